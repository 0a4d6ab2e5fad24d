/*
 * Drives FormMain through its toolbar, client search and file dialog as a user would, and checks
 * its grids, messages and saved workbooks. Each test takes an Arbeitsordner for its data and
 * registry values and a Meldungen whose Texte it checks. It starts the form, picks a client with
 * MandantWaehlen and opens a balance list with SaldenlisteOeffnen. Both helpers queue their Ablauf
 * steps before the click that opens the modal dialog, because that click blocks until the dialog
 * closes. Private controls are reached by field name, toolbar clicks call the form's
 * "<name>_ItemClick" handlers directly, and Zeilen and Konten turn a grid into the texts the
 * assertions compare.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using ClosedXML.Excel;
using DevExpress.XtraBars;
using DevExpress.XtraGrid;
using TelroVo.Toolbox.Saldenabgleich;
using Xunit;

namespace CsTests.Saldenabgleich
{
    /// <summary>
    /// Saldenabgleich (with Saldenabgleich.Salden): the jobs of FormMain against the ADDISON
    /// stand-in, driven as a user would (client search, file dialog, bar buttons). The host holds
    /// client 1001 with two fiscal years; its 2024 balances differ from Saldenliste.csv in account
    /// 1200 (100,00), 8400 is missing in the file, 9999 is missing in the host, 0480 (all zero) is
    /// missing in the file.
    /// </summary>
    public class SaldenabgleichTests
    {
        /// <summary>
        /// Shows the form without a modal loop and pumps pending messages once before the test goes
        /// on; "addison" with an empty connection is the host-file environment, while
        /// SaldenabgleichAkteTests passes "akte" and a connection text.
        /// </summary>
        internal static FormMain Starten(string umgebung = "addison", string verbindung = "")
        {
            var form = new FormMain(umgebung, verbindung);
            form.Show();
            Application.DoEvents();
            return form;
        }

        internal static BarEditItem Eingabe(FormMain form, string name) => Ablauf.Feld<BarEditItem>(form, name);

        internal static bool Aktiv(FormMain form, string name) => Ablauf.Feld<BarItem>(form, name).Enabled;

        /// <summary>
        /// Calls the handler directly with a null sender; if the handler opens a modal dialog, this
        /// call blocks until the dialog closes, so callers must queue their Ablauf steps first.
        /// </summary>
        internal static void Klick(FormMain form, string name) =>
            Ablauf.Aufruf(form, name + "_ItemClick", null, new ItemClickEventArgs(Ablauf.Feld<BarItem>(form, name)));

        /// <summary>Opens the client search; each filter text is typed into the Bezeichnung filter and confirmed with Übernehmen.</summary>
        internal static void MandantWaehlen(FormMain form, params string[] filter)
        {
            using (var ablauf = new Ablauf())
            {
                // One step per filter text. With two texts the dialog must stay open after the
                // first Übernehmen, or the second step waits in vain and Fehler is set after 20 s.
                foreach (var text in filter)
                    ablauf.Schritt(() =>
                    {
                        var dlg = Ablauf.Dialog<FormMandantSearch>();
                        if (dlg == null)
                            return false;
                        // Single throws if the dialog holds no such box or more than one.
                        Ablauf.Alle(dlg).OfType<TextBox>().Single(t => t.Name == "filter_Bezeichnung").Text = text;
                        Ablauf.Feld<Button>(dlg, "Btn_Uebernehmen").PerformClick();
                        return true;
                    });
                // The last step waits for the dialog to close, so a dialog that never closes ends
                // as a timeout in Fehler rather than a hung test.
                ablauf.Schritt(() => Ablauf.Dialog<FormMandantSearch>() == null);
                Klick(form, "bar_Btn_Search_Mandant");
                // Checked only after Klick returns, that is, once the dialog is gone.
                Assert.Null(ablauf.Fehler);
            }
        }

        /// <summary>Opens the file dialog, goes to the folder, checks the file is listed and opens it.</summary>
        internal static void SaldenlisteOeffnen(FormMain form, string ordner, string datei = "Saldenliste.csv")
        {
            // The first step sets it and the later steps read it through the local functions.
            Form dlg = null;
            // The box that takes typed names: exactly a ComboBox, not a derived type, and not a
            // list-only one.
            ComboBox name() => Ablauf.Alle(dlg).OfType<ComboBox>().First(c => c.GetType() == typeof(ComboBox) && c.DropDownStyle != ComboBoxStyle.DropDownList);
            Button oeffnen() => Ablauf.Alle(dlg).OfType<Button>().First(b => b.Text == "Open");
            using (var ablauf = new Ablauf())
            {
                ablauf.Schritt(() =>
                {
                    dlg = Ablauf.Dialog("DialogForm");
                    if (dlg == null)
                        return false;
                    // Typing the folder and pressing Open moves to that folder; the file name is
                    // entered only in the next step.
                    name().Text = ordner;
                    oeffnen().PerformClick();
                    return true;
                });
                ablauf.Schritt(() =>
                {
                    var liste = Ablauf.Alle(dlg).OfType<ListView>().Single();
                    // Returning false keeps waiting until the folder's listing shows the file, up
                    // to the 20 s timeout.
                    if (!liste.Items.Cast<ListViewItem>().Any(i => i.Text == datei))
                        return false;
                    name().Text = datei;
                    oeffnen().PerformClick();
                    return true;
                });
                ablauf.Schritt(() => Ablauf.Dialog("DialogForm") == null);
                Klick(form, "bar_Btn_Open_File");
                Assert.Null(ablauf.Fehler);
            }
        }

        /// <summary>The rows a grid shows: its visible cells as displayed, joined by ';'.</summary>
        internal static List<string> Zeilen(FormMain form, string grid)
        {
            // The grid is taken as the single DataGridView inside the GridControl field.
            var dgv = Ablauf.Feld<GridControl>(form, grid).Controls.OfType<DataGridView>().Single();
            // Hidden columns are left out and the rest are taken in display order, so reordering
            // columns changes the expected texts.
            var spalten = dgv.Columns.Cast<DataGridViewColumn>().Where(c => c.Visible).OrderBy(c => c.DisplayIndex).ToList();
            // FormattedValue gives the text as displayed, for example 1450 as "1.450,00".
            return dgv.Rows.Cast<DataGridViewRow>()
                .Select(r => string.Join(";", spalten.Select(c => Convert.ToString(r.Cells[c.Index].FormattedValue)))).ToList();
        }

        /// <summary>
        /// The first field of each row, the account number as displayed, for example "0480" with
        /// its leading zero.
        /// </summary>
        internal static List<string> Konten(FormMain form, string grid) => Zeilen(form, grid).Select(z => z.Split(';')[0]).ToList();

        [Fact]
        public void MandantUndJahrWaehlen()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                var form = Starten();
                // The file cannot be opened before a client is chosen.
                Assert.False(Aktiv(form, "bar_Btn_Open_File"));

                // A filter that matches no client first: Übernehmen has nothing to take.
                MandantWaehlen(form, "gibt es nicht", "Beispiel");

                Assert.Equal(new[] { "Kein Mandant ausgewählt" }, meldungen.Texte);
                // The field shows two spaces after '|', while the manager's list in
                // AnmeldungMitDenEinstellungen shows one.
                Assert.Equal("1001 |  Beispiel", Eingabe(form, "bar_Txt_Mandant").EditValue);
                // The client's two fiscal years, newest first; the newest is the one preselected.
                Assert.Equal(new object[] { "01.01.2024 - 31.12.2024", "01.01.2023 - 31.12.2023" }, Ablauf.Feld<DevExpress.XtraEditors.Repository.RepositoryItemComboBox>(form, "repositoryItemComboBox_Jahr").Items);
                Assert.Equal("01.01.2024 - 31.12.2024", Eingabe(form, "bar_Cbx_Jahr").EditValue);
                Assert.True(Aktiv(form, "bar_Cbx_Jahr") && Aktiv(form, "bar_Btn_Open_File") && Aktiv(form, "bar_Btn_New"));
                form.Close();
            }
        }

        /// <summary>The sign-in to the host takes its user and password from the program's settings.</summary>
        [Fact]
        public void AnmeldungMitDenEinstellungen()
        {
            // The settings object is reached by reflection through the type's static Default
            // property.
            var einstellungen = (System.Configuration.ApplicationSettingsBase)typeof(FormMain).Assembly
                .GetType("TelroVo.Toolbox.Saldenabgleich.Properties.Settings").GetProperty("Default").GetValue(null);
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                string daten = Path.Combine(ordner.Pfad, "AddisonDaten.json");
                // The data file's password is changed to "anders"; the client list can load only
                // if the settings carry the same value.
                File.WriteAllText(daten, File.ReadAllText(daten, Encoding.UTF8).Replace("\"Passwort\": \"<password>\"", "\"Passwort\": \"anders\""), Encoding.UTF8);
                try
                {
                    // The change is in memory only; Reload in the finally block restores the
                    // stored settings for the other tests.
                    einstellungen["AddisonPassword"] = "anders";
                    var form = Starten();
                    // Seeing both clients shows the sign-in succeeded with the changed password.
                    Assert.Equal(new[] { "1001 | Beispiel", "1002 | Muster KG" }, form.manager.ListMandantenauswahl);
                    form.Close();
                }
                finally
                {
                    einstellungen.Reload();
                }
            }
        }

        /// <summary>A double-click on a client's row takes that client, as Übernehmen does.</summary>
        [Fact]
        public void DoppelklickAufEinenMandanten()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            using (var ablauf = new Ablauf())
            {
                var form = Starten();
                ablauf.Schritt(() =>
                {
                    var dlg = Ablauf.Dialog<FormMandantSearch>();
                    if (dlg == null)
                        return false;
                    var dgv = Ablauf.Alle(dlg).OfType<DataGridView>().Single();
                    // Row 1 is the second client, 1002 Muster KG; the current cell is set first so
                    // the double-click acts on that row.
                    dgv.CurrentCell = dgv.Rows[1].Cells[1];
                    // The rectangle of column 1 in row 1, in grid coordinates; the click point
                    // lies 5 px inside its corner.
                    var zelle = dgv.GetCellDisplayRectangle(1, 1, false);
                    // Calls the protected OnMouseDoubleClick by reflection with a two-click
                    // MouseEventArgs, because the test sends no real mouse input.
                    typeof(DataGridView).GetMethod("OnMouseDoubleClick", System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.NonPublic)
                        .Invoke(dgv, new object[] { new MouseEventArgs(MouseButtons.Left, 2, zelle.X + 5, zelle.Y + 5, 0) });
                    return true;
                });
                // Waits for the dialog to close, which shows the double-click alone took the
                // client.
                ablauf.Schritt(() => Ablauf.Dialog<FormMandantSearch>() == null);
                Klick(form, "bar_Btn_Search_Mandant");

                Assert.Null(ablauf.Fehler);
                // No "Kein Mandant ausgewählt" appears, because the double-click did take a
                // client.
                Assert.Empty(meldungen.Texte);
                Assert.Equal("1002 |  Muster KG", Eingabe(form, "bar_Txt_Mandant").EditValue);
                Assert.Equal("01.01.2024 - 31.12.2024", Eingabe(form, "bar_Cbx_Jahr").EditValue);
                form.Close();
            }
        }

        [Fact]
        public void SaldenlisteInBeideRichtungenVergleichen()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                var form = Starten();
                MandantWaehlen(form, "Beispiel");
                SaldenlisteOeffnen(form, ordner.Pfad);

                Assert.Empty(meldungen.Texte);
                Assert.Equal(Path.Combine(ordner.Pfad, "Saldenliste.csv"), Eingabe(form, "bar_Txt_Datei").EditValue);
                // The host's accounts in host order, including 0480, which is zero and absent from
                // the list.
                Assert.Equal(new[] { "1200", "4400", "8400", "0480", "10000", "70000" }, Konten(form, "gridControl_WK_Alle"));
                Assert.Equal(new[] { "1200", "4400", "8400", "0480" }, Konten(form, "gridControl_WK_Sachkonten"));
                Assert.Equal(new[] { "10000" }, Konten(form, "gridControl_WK_Debitoren"));
                Assert.Equal(new[] { "70000" }, Konten(form, "gridControl_WK_Kreditoren"));
                // The list's rows: 9999 appears only here, and 8400 and 0480 are absent.
                Assert.Equal(new[] { "1200;Bank;1.000,00;1.450,00", "4400;Erlöse 19%;0,00;-2.000,00", "10000;Kunde A;100,00;150,00", "70000;Lieferant B;-50,00;-150,00", "9999;Nur Toolbox;0,00;12,34" },
                    Zeilen(form, "gridControl_Toolbox_Alle"));

                // Host 1200 balance 1550 minus the list's 1450 gives 100; both openings are 1000,
                // so the opening difference is 0,00.
                Assert.Equal(new[] { "1200;Bank;0,00;100,00" }, Zeilen(form, "gridControl_WK_Differenzen"));
                // 8400 (−300) is missing from the list; 0480 is missing too but is not reported
                // because it is zero.
                Assert.Equal(new[] { "8400;Erlöse 7%;0,00;-300,00" }, Zeilen(form, "gridControl_WK_NotFound"));
                // The same 1200 difference seen from the list's side: 1450 − 1550 = −100.
                Assert.Equal(new[] { "1200;Bank;0,00;-100,00" }, Zeilen(form, "gridControl_Toolbox_Differenzen"));
                Assert.Equal(new[] { "9999;Nur Toolbox;0,00;12,34" }, Zeilen(form, "gridControl_Toolbox_NotFound"));
                // Once a comparison has run, the client search stays disabled;
                // NeuSetztDieMaskeZurueck shows that Neu enables it again.
                Assert.False(Aktiv(form, "bar_Btn_Search_Mandant"));
                Assert.True(Aktiv(form, "bar_Btn_Save"));
                form.Close();
            }
        }

        [Fact]
        public void SpeichernSchreibtDieDifferenzmappenNebenDieSaldenliste()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                var form = Starten();
                MandantWaehlen(form, "Beispiel");
                SaldenlisteOeffnen(form, ordner.Pfad);

                Klick(form, "bar_Btn_Save");

                Assert.StartsWith("Prüfung gespeichert unter", Assert.Single(meldungen.Texte));
                // The name is built from the client number and the fiscal year's first and last
                // day, followed by one suffix per workbook; the files go into the list's folder.
                var name = "Saldenabgleich_M1001_01.01.2024_31.12.2024_";
                // Four workbooks, one per difference grid, although each holds just one row here.
                Assert.Equal(new[] { "Diff_in_Toolbox", "Diff_in_WK", "Fehlt_in_Toolbox", "Fehlt_in_WK" }.Select(n => name + n + ".xlsx"),
                    Directory.GetFiles(ordner.Pfad, "*.xlsx").Select(Path.GetFileName).OrderBy(n => n));
                using (var mappe = new XLWorkbook(Path.Combine(ordner.Pfad, name + "Diff_in_Toolbox.xlsx")))
                {
                    var blatt = mappe.Worksheets.Single();
                    Assert.Equal(new[] { "Konto", "Bezeichnung", "Differenz zum AB", "Differenz zum Saldo" }, blatt.Row(1).CellsUsed().Select(c => c.GetString()));
                    // Account and name come back as text and the amounts as numbers (double).
                    Assert.Equal(new object[] { "1200", "Bank", 0.0, 100.0 }, blatt.Row(2).Cells(1, 4).Select(c => c.Value));
                    // Only one data row: the single 1200 difference.
                    Assert.True(blatt.Row(3).IsEmpty());
                }
                using (var mappe = new XLWorkbook(Path.Combine(ordner.Pfad, name + "Fehlt_in_WK.xlsx")))
                {
                    var blatt = mappe.Worksheets.Single();
                    Assert.Equal(new[] { "Konto", "Bezeichnung", "AB", "Saldo" }, blatt.Row(1).CellsUsed().Select(c => c.GetString()));
                    // Missing-account workbooks carry AB and Saldo instead of differences; 9999
                    // holds 0 and 12.34.
                    Assert.Equal(new object[] { "9999", "Nur Toolbox", 0.0, 12.34 }, blatt.Row(2).Cells(1, 4).Select(c => c.Value));
                }
                form.Close();
            }
        }

        /// <summary>The ADDISON grids show each account's year debit and credit summed over its booking circles (1200: circles 0 and 1).</summary>
        [Fact]
        public void AddisonZeigtJahrSollUndHabenUeberAlleBuchungskreise()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                var form = Starten();
                MandantWaehlen(form, "Beispiel");
                SaldenlisteOeffnen(form, ordner.Pfad);

                // The columns are opening, debit, credit and balance; 1200 gives 1000 + 570 − 20 =
                // 1550, with its 570 debit and 20 credit summed over circles 0 and 1.
                Assert.Equal(new[] { "1200;Bank;1.000,00;570,00;20,00;1.550,00", "4400;Erlöse 19%;0,00;0,00;2.000,00;-2.000,00", "8400;Erlöse 7%;0,00;0,00;300,00;-300,00",
                    "0480;BGA;0,00;0,00;0,00;0,00", "10000;Kunde A;100,00;250,00;200,00;150,00", "70000;Lieferant B;-50,00;0,00;100,00;-150,00" }, Zeilen(form, "gridControl_WK_Alle"));
                form.Close();
            }
        }

        /// <summary>An account number with a leading zero stays text in the saved workbook.</summary>
        [Fact]
        public void GespeicherteMappeBehaeltFuehrendeNullen()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                var unterordner = Directory.CreateDirectory(Path.Combine(ordner.Pfad, "null")).FullName;
                // A four-field list with no BUKR column; 0420 is unknown to the host, so it lands
                // in Fehlt_in_WK.
                File.WriteAllText(Path.Combine(unterordner, "Saldenliste.csv"), "KONTO;BEZEICHNUNG;AB;Saldo\r\n0420;\"Kasse\";0;5\r\n", Encoding.GetEncoding(1252));
                var form = Starten();
                MandantWaehlen(form, "Beispiel");
                SaldenlisteOeffnen(form, unterordner);

                Klick(form, "bar_Btn_Save");

                using (var mappe = new XLWorkbook(Path.Combine(unterordner, "Saldenabgleich_M1001_01.01.2024_31.12.2024_Fehlt_in_WK.xlsx")))
                    Assert.Equal(new object[] { "0420", "Kasse", 0.0, 5.0 }, mappe.Worksheets.Single().Row(2).Cells(1, 4).Select(c => c.Value));
                form.Close();
            }
        }

        [Fact]
        public void NeuSetztDieMaskeZurueck()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                var form = Starten();
                MandantWaehlen(form, "Beispiel");
                SaldenlisteOeffnen(form, ordner.Pfad);

                Klick(form, "bar_Btn_New");

                Assert.Equal("", Eingabe(form, "bar_Txt_Mandant").EditValue);
                Assert.Equal("", Eingabe(form, "bar_Cbx_Jahr").EditValue);
                Assert.True(Aktiv(form, "bar_Btn_Search_Mandant"));
                // After Neu only the client search is enabled, as right after start.
                Assert.False(Aktiv(form, "bar_Cbx_Jahr") || Aktiv(form, "bar_Btn_Open_File") || Aktiv(form, "bar_Btn_Save") || Aktiv(form, "bar_Btn_New"));
                Assert.Empty(Zeilen(form, "gridControl_WK_Alle"));
                Assert.Empty(Zeilen(form, "gridControl_Toolbox_NotFound"));

                // A second run after Neu shows that run's results only.
                MandantWaehlen(form, "Beispiel");
                SaldenlisteOeffnen(form, ordner.Pfad);
                // Six rows, not twelve: the second run replaces the first run's rows rather than
                // adding to them.
                Assert.Equal(6, Zeilen(form, "gridControl_WK_Alle").Count);
                Assert.Equal(new[] { "1200;Bank;0,00;100,00" }, Zeilen(form, "gridControl_WK_Differenzen"));
                Assert.Empty(meldungen.Texte);
                form.Close();
            }
        }

        [Fact]
        public void HilfeOhneDokumentationMeldetDas()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                var form = Starten();
                // Without documentation, the help button only shows a message.
                Klick(form, "bar_Btn_Help");
                Assert.Equal(new[] { "Dokumentation nicht vorhanden" }, meldungen.Texte);
                form.Close();
            }
        }

        /// <summary>
        /// A list in the five-field layout (the third field is skipped) that matches the host in
        /// every account: nothing differs, and there is nothing to save. Accounts that are zero in
        /// the host (0480) need not be in the list.
        /// </summary>
        [Fact]
        public void OhneDifferenzenGibtEsNichtsZuSpeichern()
        {
            using (var ordner = new Arbeitsordner())
            using (var meldungen = new Meldungen())
            {
                var unterordner = Directory.CreateDirectory(Path.Combine(ordner.Pfad, "gleich")).FullName;
                // The same rows as Gleich and GleichPersonen in AddisonSaldoTests; the BUKR field
                // is read past.
                File.WriteAllText(Path.Combine(unterordner, "Saldenliste.csv"),
                    "KONTO;BEZEICHNUNG;BUKR;AB;Saldo\r\n1200;\"Bank\";0;1000;1550\r\n4400;\"Erlöse 19%\";0;0;-2000\r\n8400;\"Erlöse 7%\";0;0;-300\r\n" +
                    "10000;\"Kunde A\";0;100;150\r\n70000;\"Lieferant B\";0;-50;-150\r\n", Encoding.GetEncoding(1252));
                var form = Starten();
                MandantWaehlen(form, "Beispiel");
                SaldenlisteOeffnen(form, unterordner);

                // Five rows, because the list holds neither 0480 nor an extra account such as
                // 9999.
                Assert.Equal(5, Zeilen(form, "gridControl_Toolbox_Alle").Count);
                Klick(form, "bar_Btn_Save");

                // One message after the comparison and one after Save; no workbook is written.
                Assert.Equal(new[] { "Keine Differenzen vorhanden", "Keine Differenzen zum Speichern vorhanden" }, meldungen.Texte);
                Assert.Empty(Directory.GetFiles(unterordner, "*.xlsx"));
                form.Close();
            }
        }
    }
}
