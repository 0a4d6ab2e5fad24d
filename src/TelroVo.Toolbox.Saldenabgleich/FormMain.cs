/*
 * Compares the account balances of the WK accounting source with a balance list file (Saldenliste)
 * chosen by the user, for one client and one fiscal year, and shows the results in grids. The
 * constructor resolves the environment and installation path and loads the client list. The client
 * search then loads that client's fiscal years, and choosing a file starts Action. Action fills
 * faktoren from the year box and file path, lets the manager or the SaldenAkteDALTETEC source fill
 * the WK lists, lets the manager process the file side, and binds the result lists to nine grids.
 * Save exports the non-empty difference and not-found grids as xlsx files, and "Neu" empties grids
 * and manager lists for the next client.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid.Views.Grid;
using TelroVo.Toolbox.Saldenabgleich.Salden;
using Microsoft.Win32;
using DevExpress.XtraGrid.Columns;
using System.IO;
using TelroVo.Toolbox.Saldenabgleich.AkteDALTETECSalden;

namespace TelroVo.Toolbox.Saldenabgleich
{
    /// <summary>
    /// The form keeps the state of one comparison run in manager and faktoren between event
    /// handlers. The enabled flags of the toolbar items set the order of steps: client search
    /// first, then year and file, where choosing a file starts a run, then Save or Neu. Client
    /// search is disabled by a run and enabled again only by Neu.
    /// </summary>
    public class FormMain : XtraForm
    {
        
        /// <summary>
        /// Created in the constructor with user and password from the application settings. Its
        /// lists feed every grid and keep their rows until Neu clears them, so they outlive a
        /// single run.
        /// </summary>
        public Salden.Manager? manager;
        /// <summary>
        /// Collects the run parameters step by step. The client search sets Mandant_Nummer, and
        /// FaktorenErmitteln sets the period, the file and the import folder. This same instance is
        /// passed to every manager call and to the second source's queries.
        /// </summary>
        public Salden.Faktoren faktoren;

        /// <summary>
        /// The field initializer runs before the constructor body. SetUmgebung then overwrites this
        /// value, except for an environment that matches neither branch, which keeps it.
        /// </summary>
        private object PathInstallation = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", "");

        /// <summary>
        /// Holds the environment name in lower case. Only "addison" and "akte" select a data
        /// source. Any other value gives an empty client list and skips the WK fetch in
        /// Datenabrufe.
        /// </summary>
        private string? _Umgebung;
        /// <summary>
        /// Stored as the caller passed it. Only the "akte" branch of MandantenLesen uses it.
        /// </summary>
        private string? _Connection;
        /// <summary>
        /// Created only in the "akte" branch of MandantenLesen. It is used only behind the same
        /// "akte" checks in Datenabrufe, the client search and SetzenProduktname.
        /// </summary>
        private SaldenAkteDALTETEC? _SaldenAkteDALTETEC;
        /// <summary>
        /// One list instance is shared by the lookup editor and the search dialog. MandantenLesen
        /// fills it once during construction, and nothing in this form clears it.
        /// </summary>
        private readonly List<Mandanten> _Mandantenauswahl_Search = [];

        /// <summary>
        /// Set from the second source after a successful connection.
        /// </summary>
        private string _ProduktName;

        /// <summary>
        /// The order matters. SetUmgebung runs first, then the designer layout, then manager and
        /// faktoren, then the client list. The toolbar states come last because they read
        /// manager.PathExportKonvertierung.
        /// </summary>
        public FormMain(string env, string connection)
        {
            // This must run before MandantenLesen, because the client query and the installation
            // path both depend on _Umgebung. Its message box can appear before the form is built.
            SetUmgebung(env);
            // The connection string is only consumed when the second environment opens its
            // SaldenAkteDALTETEC in MandantenLesen.
            _Connection = connection;

            // Creates every control and toolbar item. Every later line that touches a bar item or
            // a grid depends on this call having run.
            InitializeComponent();

            // Setting the cursor only shows while messages are pumped, hence the DoEvents after
            // it.
            Cursor.Current = Cursors.WaitCursor;
            Application.DoEvents();

            // Datenbankverbindung und versch. Voreinstellungen
            manager = new Manager { AddisonUser = Properties.Settings.Default.AddisonUser, AddisonPassword = Properties.Settings.Default.AddisonPassword };
            // faktoren must exist before the client search writes Mandant_Nummer into it.
            faktoren = new();

            // Replaces the "Form1" title that InitializeComponent sets.
            Text = "Saldenabgleich";

            // Mandantenliste
            MandantenLesen();

            // The lookup shows Bezeichnung and stores Nummer. It is bound to the same list
            // instance that MandantenLesen fills and the search dialog receives.
            repositoryItemLookUpEdit_Mandant.DataSource = _Mandantenauswahl_Search;
            repositoryItemLookUpEdit_Mandant.DisplayMember = "Bezeichnung";
            repositoryItemLookUpEdit_Mandant.ValueMember = "Nummer";
            repositoryItemLookUpEdit_Mandant.ShowFooter = false;

            // In the start state, client search is the only usable step. Its button keeps its
            // default enabled state, while year, file, Neu and Save are switched off here.
            bar_EditItem_Mandant.EditValue = string.Empty;
            bar_EditItem_Mandant.Enabled = true;
            bar_Cbx_Jahr.EditValue = string.Empty;
            bar_Cbx_Jahr.Enabled = false;

            // The file label is disabled together with the open button because a double-click on
            // it also opens the file dialog.
            bar_StaticItem_Datei.Enabled = false;
            bar_Btn_New.Enabled = false;
            bar_Btn_Save.Enabled = false;
            bar_Btn_Open_File.Enabled = false;

            // The initial path also serves as the file dialog's starting folder in
            // Import_Saldendatei.
            bar_Txt_Datei.EditValue = manager.PathExportKonvertierung;
            // Disabled, so the path can change only through the file dialog in Import_Saldendatei.
            bar_Txt_Datei.Enabled = false;

            // Tooltip für Datei
            bar_Txt_Datei.SuperTip = new DevExpress.Utils.SuperToolTip();
            // With no fixed width and a maximum of 1000 pixels, the tooltip can widen to fit a
            // long path.
            bar_Txt_Datei.SuperTip.FixedTooltipWidth = false;
            bar_Txt_Datei.SuperTip.MaxWidth = 1000;
            
            // The text field is only 220 pixels wide, so the full path is also shown as a tooltip.
            bar_Txt_Datei.SuperTip.Items.Add(bar_Txt_Datei.EditValue.ToString());

            

            // Restores the normal cursor once the client list has been loaded.
            Cursor.Current = Cursors.Default;
            Application.DoEvents();
        }

        /// <summary>
        /// Resolves _Umgebung and PathInstallation. For example, "AKTE" becomes "akte" and reads
        /// the WACDATEN value. Null or "" becomes "addison" and reads ZMISDATA, then ZMIS if
        /// ZMISDATA is empty. An environment that matches neither keeps the ZMIS value from the
        /// field initializer.
        /// </summary>
        public void SetUmgebung(string env)
        {
            // Lowercasing makes the later exact comparisons with "addison" and "akte"
            // case-insensitive. The null-conditional call keeps a null argument as null, so the
            // fallback below applies.
            _Umgebung = env?.ToLower();
            // An empty environment falls back to the default one.
            if (string.IsNullOrEmpty(_Umgebung))
                _Umgebung = "addison";

            // Registry.GetValue returns the given default "" when the value name is missing and
            // null when the key is missing. Convert.ToString turns both into an empty string for
            // the checks that follow.
            if (_Umgebung.ToLower().Equals("addison"))
            { 
                // The data destination is preferred. The program destination is the fallback when
                // that registry value is missing or empty.
                PathInstallation = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMISDATA", "");
                if (string.IsNullOrEmpty(Convert.ToString(PathInstallation)))
                    PathInstallation = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "ZMIS", "");
            }
            else
            if (_Umgebung.ToLower().Equals("akte"))
                PathInstallation = Registry.GetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\WOW6432Node\ADDISON\Setup\Destinations", "WACDATEN", "");

            // An unresolved or missing directory is reduced to an empty path. Construction
            // continues after the message.
            if (!Directory.Exists(Convert.ToString(PathInstallation)))
            {
                PathInstallation = "";
                // The environment name is the caption of the message, so the user sees which
                // environment could not be resolved.
                MessageBox.Show($"Die WK-Umgebung wurde nicht korrekt ermittelt.", _Umgebung, MessageBoxButtons.OK, MessageBoxIcon.Asterisk);
            }
           
        }

        /// <summary>
        /// Fills _Mandantenauswahl_Search from the environment's source. It is called once, from
        /// the constructor. Any exception is shown in a message and the form still opens, possibly
        /// with fewer clients or none.
        /// </summary>
        private void MandantenLesen()
        {
            try
            {
                // Stays empty for an environment that matches neither branch, so the loop below
                // adds nothing.
                List<string> MandantenauswahlList = [];
                // The exact comparison works because SetUmgebung stored the value in lower case.
                if(_Umgebung == "addison")
                {
                    // For the default environment the database connection is opened here, so the
                    // manager is connected before any fiscal year or balance query.
                    manager.DatenbankVerbinden();
                    MandantenauswahlList = manager.ListMandantenauswahl;
                }

                if(_Umgebung=="akte")
                {
                    // The connection string from the constructor is passed straight to the second
                    // source. ConnectionOk is checked before any query runs.
                    _SaldenAkteDALTETEC = new SaldenAkteDALTETEC(_Connection);
                    // A failed connection only shows a message. The client list stays empty, and
                    // _SaldenAkteDALTETEC is still assigned and used later.
                    if(_SaldenAkteDALTETEC.ConnectionOk)
                    {
                        // These entries go through the same parsing loop below, so they need the
                        // same "number|name" form as the default environment.
                        MandantenauswahlList = _SaldenAkteDALTETEC.GetMandanten();
                        // The product name is fetched only on a working connection, after the
                        // client list.
                        SetzenProduktname();
                    }
                    else
                    {
                        // The message text includes the connection string that was tried.
                        MessageBox.Show($"Verbindung zur Datenbank ist fehlgeschlagen.{Environment.NewLine}{Environment.NewLine}{_SaldenAkteDALTETEC.ConnectionString}", "Saldenabgleich", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                    }
                }

                foreach (var m in MandantenauswahlList)
                {
                    Mandanten mandant = new();
                    // Entries have the form "number|name". For example, "1001|Example" gives
                    // Nummer 1001 and Bezeichnung "Example". A non-numeric number part or a
                    // missing '|' throws and lands in the catch below. Entries added before the
                    // failing one stay in the list.
                    mandant.Nummer = Convert.ToInt32(m.Split('|').ElementAt(0));
                    // Only the second field is kept, so a name that itself contains '|' is cut off
                    // at that point.
                    mandant.Bezeichnung = m.Split('|').ElementAt(1);
                    _Mandantenauswahl_Search.Add(mandant);
                }

            }
            catch (Exception ex)
            {
                // The environment name is part of the message, so the failing source can be told
                // apart.
                MessageBox.Show($"Fehler INIT Datenbankanbindung {_Umgebung}{Environment.NewLine}{Environment.NewLine}{ex.Message}", "Saldenabgleich", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Queries the product name from the second source. It is called only when ConnectionOk is
        /// true, so _SaldenAkteDALTETEC is set at that point.
        /// </summary>
        private void SetzenProduktname()
        {
            _ProduktName = _SaldenAkteDALTETEC.GetProduktname();
        }


        /// <summary>
        /// The file dialog is disposed in every case; a run starts only after a confirmed choice.
        /// </summary>
        private void Import_Saldendatei()
        {
            // Created before the try, so the finally block can dispose it even when a setting or
            // Action throws.
            OpenFileDialog theDialog = new OpenFileDialog();

            try
            {
                // Before any choice, this is manager.PathExportKonvertierung. After a choice, it
                // holds the full path of the chosen file.
                theDialog.InitialDirectory = bar_Txt_Datei.EditValue.ToString();
                // Only the part after '|' filters, so the dialog lists files named
                // Saldenliste.csv, the name the Datenkonverter writes. The text before it is just the label.
                theDialog.Filter = "Saldenliste (Sal*.csv)|Saldenliste.csv";
                // Cancel leaves the path, the tooltip and all grids as they were.
                if (theDialog.ShowDialog() == DialogResult.OK)
                {
                    // FileInfo yields the absolute path that is shown here and read again by
                    // FaktorenErmitteln.
                    var fileinfo = new FileInfo(theDialog.FileName);

                    // The shown path is updated before the run starts, so the field shows the new
                    // path even if the run fails.
                    bar_Txt_Datei.EditValue = fileinfo.FullName;

                    // A new SuperToolTip is built because Items.Add appends. Reusing the old one
                    // would stack every earlier path into the tooltip.
                    bar_Txt_Datei.SuperTip = new DevExpress.Utils.SuperToolTip();
                    bar_Txt_Datei.SuperTip.FixedTooltipWidth = false;
                    bar_Txt_Datei.SuperTip.MaxWidth = 1000;
                    bar_Txt_Datei.SuperTip.Items.Add(bar_Txt_Datei.EditValue.ToString());

                    // This lets the closed dialog area repaint before Action blocks the UI thread.
                    Application.DoEvents();

                    // The run starts inside the try, so the dialog object is disposed only after
                    // the whole comparison has finished.
                    Action();
                }
            }
            finally
            {
                if (theDialog != null)
                    theDialog.Dispose();
            }

        }

        /// <summary>
        /// Copies the year selection and the file path into faktoren. If the start date does not
        /// parse, only a message is shown and faktoren keeps whatever it held before. Action
        /// carries on in either case.
        /// </summary>
        private void FaktorenErmitteln()
        {
            // Used only for its DirectoryName, the folder that becomes Path_Import.
            var fileinfo = new FileInfo(bar_Txt_Datei.EditValue.ToString());
            // The year entry is expected as "start-end", e.g. "01.01.2023-31.12.2023", which gives
            // Jahr_Von 01.01.2023 and Jahr_Bis 31.12.2023. The split is on every '-', so a date
            // part that itself contains '-' breaks the pairing.
            string[] jahr = bar_Cbx_Jahr.EditValue.ToString().Split('-');
            // Only the start part is checked here. Convert.ToDateTime on jahr[1] throws if the end
            // part is missing or cannot be parsed.
            if (DateTime.TryParse(jahr[0], out _))
            {
                faktoren.Jahr_Von = Convert.ToDateTime(jahr[0]);
                faktoren.Jahr_Bis = Convert.ToDateTime(jahr[1]);
                faktoren.Datei_Saldenabgleich = bar_Txt_Datei.EditValue.ToString();
                // Exports and the conversion log both use this directory, so it always follows the
                // most recently chosen file.
                faktoren.Path_Import = fileinfo.DirectoryName;
            }
            else MessageBox.Show("Kein gültiges Jahr erkannt", "Jahresangabe", MessageBoxButtons.OK, MessageBoxIcon.Error);

        }

        /// <summary>
        /// One comparison run: read year and file, fetch both sides, read the conversion log, bind
        /// all grids, and report if nothing differs.
        /// </summary>
        private void Action()
        {
            Cursor.Current = Cursors.WaitCursor;

            // Client search stays disabled after a run and is re-enabled only by "Neu". That keeps
            // faktoren.Mandant_Nummer in step with the data now shown.
            bar_Btn_Search_Mandant.Enabled = false;
            
            // Year, file and file label stay locked while the result is shown. A new file can be
            // picked only after Neu and a new client search.
            bar_StaticItem_Datei.Enabled = false;
            bar_Btn_Open_File.Enabled = false;
            bar_Cbx_Jahr.Enabled = false;
            bar_Txt_Datei.Enabled = false;
            // Save becomes available before the data is fetched. bar_Btn_Save_ItemClick checks the
            // result lists itself.
            bar_Btn_Save.Enabled = true;

            // Lets the toolbar repaint with its new states before the blocking work below.
            Application.DoEvents();

            Cursor.Current = Cursors.WaitCursor;

            // Lesen Faktoren ausgew. Mandant, Jahr, Datei
            FaktorenErmitteln();

            // Datenabrufe needs Mandant_Nummer, Jahr_Von and Jahr_Bis from faktoren, so it must
            // follow FaktorenErmitteln.
            Datenabrufe();

            // Konvertierungslog
            manager.ImportKonvertierungLog(faktoren.Path_Import);

            // Befüllung der Grids
            gridControl_WK_Alle.DataSource = manager.list_Salden_Alle;
            // Each Init loops over the view's columns, which come from the bound list. That is why
            // it runs after the DataSource assignment and not before.
            Init_GridControl_WK_Alle();

            // The three WK category grids show the lists that Datenabrufe fills by KTOART or that
            // the manager's own fetch fills.
            gridControl_WK_Debitoren.DataSource = manager.list_Salden_Debitoren;
            Init_GridControl_WK_Debitoren();

            gridControl_WK_Kreditoren.DataSource = manager.list_Salden_Kreditoren;
            Init_GridControl_WK_Kreditoren();

            gridControl_WK_Sachkonten.DataSource = manager.list_Salden_Sachkonten;
            Init_GridControl_WK_Sachkonten();

            // This grid shows the file side, as processed by manager.DatenVerarbeiten.
            gridControl_Toolbox_Alle.DataSource = manager.list_Salden_DesktopToolbox;
            Init_GridControl_Toolbox_Alle();

            // These two grids make up the "WK -> Toolbox" tab. Differences are on top, and WK
            // accounts missing from the file's list are below.
            gridControl_WK_Differenzen.DataSource = manager.list_Salden_Differenzen_WK_Toolbox;
            Init_GridControl_WK_Differenzen();

            gridControl_WK_NotFound.DataSource = manager.list_Salden_NotFound_WK_Toolbox;
            Init_GridControl_WK_NotFound();

            // These two grids make up the "Toolbox -> WK" tab, the same comparison seen from the
            // file's list.
            gridControl_Toolbox_Differenzen.DataSource = manager.list_Salden_Differenzen_Toolbox_WK;
            Init_GridControl_Toolbox_Differenzen();

            gridControl_Toolbox_NotFound.DataSource = manager.list_Salden_NotFound_Toolbox_WK;
            Init_GridControl_Toolbox_NotFound();

            // The wait cursor ends here, before the optional message box.
            Cursor.Current = Cursors.Default;

            // Lets the bound grids paint before the message box blocks the thread.
            Application.DoEvents();

            // Single & is used, so all four counts are always read; the result is the same as with
            // &&. The message appears only when both difference lists and both not-found lists are
            // empty.
            if (manager.list_Salden_NotFound_Toolbox_WK.Count == 0 & manager.list_Salden_NotFound_WK_Toolbox.Count == 0
                & manager.list_Salden_Differenzen_Toolbox_WK.Count == 0 & manager.list_Salden_Differenzen_WK_Toolbox.Count == 0)
                MessageBox.Show($"Keine Differenzen vorhanden", "Saldenabgleich", MessageBoxButtons.OK, MessageBoxIcon.Information);

        }

        /// <summary>
        /// This fills the WK side from the environment's source and then processes the imported
        /// list.
        /// </summary>
        private void Datenabrufe()
        {
            // In this environment the manager fetches the WK side itself, using the client and
            // period in faktoren.
            if (_Umgebung == "addison")
                // Datenabruf WK-Addison
                manager.Datenabrufe(faktoren);

            if (_Umgebung == "akte")
            {
                // Client number and period come from faktoren, so FaktorenErmitteln must have run
                // first.
                List<SaldoAkteDALTETEC> list = _SaldenAkteDALTETEC.GetSalden(faktoren.Mandant_Nummer, faktoren.Jahr_Von, faktoren.Jahr_Bis);
                // Each record goes into the all-accounts list and at most one category list. If
                // its KONTO is new, it also goes into the dictionary.
                foreach (var item in list)
                {
                    // Records from the second source are copied into Addison_Saldo so that all
                    // grids and manager lists work with one row type.
                    Addison_Saldo saldo = new()
                    {
                        KONTO = item.KONTO,
                        BEZEICHNUNG = item.BEZEICHNUNG,
                        EbSaldo = item.EbSaldo,
                        JvkzSoll = item.JvkzSoll,
                        JvkZHaben = item.JvkZHaben,
                        EndSaldo = item.EndSaldo
                    };
                    // This appends to the manager lists. They are emptied only in
                    // bar_Btn_New_ItemClick, so a second run without "Neu" adds to the rows of the
                    // first.
                    manager.list_Salden_Alle.Add(saldo);
                    // KTOART 0, 1 and 2 select the Sachkonten, Debitoren and Kreditoren lists. Any
                    // other value appears only in the all-accounts list.
                    if (item.KTOART == 0)
                        manager.list_Salden_Sachkonten.Add(saldo);
                    if (item.KTOART == 1)
                        manager.list_Salden_Debitoren.Add(saldo);
                    if (item.KTOART == 2)
                        manager.list_Salden_Kreditoren.Add(saldo);


                    // The first record for a KONTO wins in the dictionary. Later duplicates still
                    // go into the lists above.
                    if (!manager.Dict_Konten_WK.ContainsKey(saldo.KONTO))
                        manager.Dict_Konten_WK.Add(item.KONTO, saldo);
                }
            }
            

            // Datenabrufe DesktopToolbox
            manager.DatenVerarbeiten(faktoren);
        }

        /// <summary>
        /// The grid setup methods only differ in the view they touch and in which columns they hide
        /// or rename. Columns are read-only, and balance fields use two decimals.
        /// </summary>
        private void Init_GridControl_WK_Alle()
        {
            // Header text is centered for all columns of this view.
            gridView_WK_Alle.Appearance.HeaderPanel.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;

            // The columns are the ones generated for the row type that Action bound just before
            // this call.
            foreach (GridColumn col in gridView_WK_Alle.Columns)
            {
                // These are the defaults for every column: read-only, visible and at least 80
                // pixels wide. The field checks below override only the columns they match.
                col.OptionsColumn.AllowEdit = false;
                col.Visible = true;
                col.MinWidth = 80;

                // The FieldName comparisons are exact and case-sensitive. They must match the row
                // type's property names, including the capital Z in JvkZHaben.
                if (col.FieldName.Equals("EbSaldo"))
                {
                    // Balance columns get a wider minimum width of 90 pixels.
                    col.MinWidth = 90;
                    col.Caption = "AB";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    // The number format applies the current culture's separators. For example,
                    // 1234.5 shows as "1.234,50" under German settings.
                    col.DisplayFormat.FormatString = "#,##0.00";
                    // Filtering matches the formatted text, so filter input has to be typed the
                    // way the cell shows it.
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("EndSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Saldo";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("JvkzSoll"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Soll";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("JvkZHaben"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Haben";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("BEZEICHNUNG"))
                {
                    // The name column gets the widest minimum width, 120 pixels.
                    col.MinWidth = 120;
                    col.Caption = "Bezeichnung";
                }
                else if (col.FieldName.Equals("KONTO"))
                {
                    col.MinWidth = 80;
                    // Header and cells share one color so that the account column, the matching
                    // key, stands out.
                    col.AppearanceHeader.BackColor = System.Drawing.Color.LightYellow;
                    col.AppearanceCell.BackColor = System.Drawing.Color.LightYellow;
                    col.Caption = "Konto";
                }
            }
        }

        /// <summary>
        /// Same setup as Init_GridControl_WK_Alle, applied to the Debitoren view.
        /// </summary>
        private void Init_GridControl_WK_Debitoren()
        {
            gridView_WK_Debitoren.Appearance.HeaderPanel.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;

            foreach (GridColumn col in gridView_WK_Debitoren.Columns)
            {
                col.OptionsColumn.AllowEdit = false;
                col.Visible = true;
                col.MinWidth = 80;

                if (col.FieldName.Equals("EbSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "AB";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("EndSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Saldo";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("JvkzSoll"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Soll";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("JvkZHaben"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Haben";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("BEZEICHNUNG"))
                {
                    col.MinWidth = 120;
                    col.Caption = "Bezeichnung";
                }
                else if (col.FieldName.Equals("KONTO"))
                {
                    col.MinWidth = 80;
                    col.AppearanceHeader.BackColor = System.Drawing.Color.LightYellow;
                    col.AppearanceCell.BackColor = System.Drawing.Color.LightYellow;
                    col.Caption = "Konto";
                }

            }
        }

        /// <summary>
        /// Same setup as Init_GridControl_WK_Alle, applied to the Kreditoren view.
        /// </summary>
        private void Init_GridControl_WK_Kreditoren()
        {
            gridView_WK_Kreditoren.Appearance.HeaderPanel.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;

            foreach (GridColumn col in gridView_WK_Kreditoren.Columns)
            {
                col.OptionsColumn.AllowEdit = false;
                col.Visible = true;
                col.MinWidth = 80;

                if (col.FieldName.Equals("EbSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "AB";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("EndSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Saldo";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("JvkzSoll"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Soll";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("JvkZHaben"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Haben";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("BEZEICHNUNG"))
                {
                    col.MinWidth = 120;
                    col.Caption = "Bezeichnung";
                }
                else if (col.FieldName.Equals("KONTO"))
                {
                    col.MinWidth = 80;
                    col.AppearanceHeader.BackColor = System.Drawing.Color.LightYellow;
                    col.AppearanceCell.BackColor = System.Drawing.Color.LightYellow;
                    col.Caption = "Konto";
                }
            }
        }

        /// <summary>
        /// Same setup as Init_GridControl_WK_Alle, applied to the Sachkonten view.
        /// </summary>
        private void Init_GridControl_WK_Sachkonten()
        {
            gridView_WK_Sachkonten.Appearance.HeaderPanel.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;

            foreach (GridColumn col in gridView_WK_Sachkonten.Columns)
            {
                col.OptionsColumn.AllowEdit = false;
                col.Visible = true;
                col.MinWidth = 80;

                if (col.FieldName.Equals("EbSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "AB";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("EndSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Saldo";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("JvkzSoll"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Soll";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("JvkZHaben"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Haben";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("BEZEICHNUNG"))
                {
                    col.MinWidth = 120;
                    col.Caption = "Bezeichnung";
                }
                else if (col.FieldName.Equals("KONTO"))
                {
                    col.MinWidth = 80;
                    col.AppearanceHeader.BackColor = System.Drawing.Color.LightYellow;
                    col.AppearanceCell.BackColor = System.Drawing.Color.LightYellow;
                    col.Caption = "Konto";
                }
            }
        }


        /// <summary>
        /// Same field rules as the WK views, except that the yearly debit and credit columns end up
        /// hidden.
        /// </summary>
        private void Init_GridControl_Toolbox_Alle()
        {
            gridView_Toolbox_Alle.Appearance.HeaderPanel.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;

            foreach (GridColumn col in gridView_Toolbox_Alle.Columns)
            {
                col.OptionsColumn.AllowEdit = false;
                col.Visible = true;
                col.MinWidth = 80;

                if (col.FieldName.Equals("EbSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "AB";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("EndSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Saldo";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("JvkzSoll"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Soll";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                    // The loop first sets Visible = true, so this later false is what hides the
                    // yearly debit column in this view. Moving it before the loop start would undo
                    // it.
                    col.Visible = false;
                }
                else if (col.FieldName.Equals("JvkZHaben"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Haben";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                    // Like JvkzSoll above, the credit column is hidden by this assignment, which
                    // comes after the loop's Visible = true.
                    col.Visible = false;
                }
                else if (col.FieldName.Equals("BEZEICHNUNG"))
                {
                    col.MinWidth = 120;
                    col.Caption = "Bezeichnung";
                }
                else if (col.FieldName.Equals("KONTO"))
                {
                    col.MinWidth = 80;
                    col.AppearanceHeader.BackColor = System.Drawing.Color.LightYellow;
                    col.AppearanceCell.BackColor = System.Drawing.Color.LightYellow;
                    col.Caption = "Konto";
                }
            }
        }

        /// <summary>
        /// Same setup as Init_GridControl_Toolbox_Alle, for the file rows that have no WK match.
        /// The yearly columns are hidden here as well.
        /// </summary>
        private void Init_GridControl_Toolbox_NotFound()
        {
            gridView_Toolbox_NotFound.Appearance.HeaderPanel.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;

            foreach (GridColumn col in gridView_Toolbox_NotFound.Columns)
            {
                col.OptionsColumn.AllowEdit = false;
                col.Visible = true;
                col.MinWidth = 80;

                if (col.FieldName.Equals("EbSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "AB";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("EndSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Saldo";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("JvkzSoll"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Soll";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                    col.Visible = false;
                }
                else if (col.FieldName.Equals("JvkZHaben"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Haben";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                    col.Visible = false;
                }
                else if (col.FieldName.Equals("BEZEICHNUNG"))
                {
                    col.MinWidth = 120;
                    col.Caption = "Bezeichnung";
                }
                else if (col.FieldName.Equals("KONTO"))
                {
                    col.MinWidth = 80;
                    col.AppearanceHeader.BackColor = System.Drawing.Color.LightYellow;
                    col.AppearanceCell.BackColor = System.Drawing.Color.LightYellow;
                    col.Caption = "Konto";
                }
            }
        }
        /// <summary>
        /// Setup for difference rows. The two difference fields get captions and the number format,
        /// and Bezeichnung and Konto are styled as in the other views.
        /// </summary>
        private void Init_GridControl_Toolbox_Differenzen()
        {
            gridView_Toolbox_Differenzen.Appearance.HeaderPanel.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;

            foreach (GridColumn col in gridView_Toolbox_Differenzen.Columns)
            {
                col.OptionsColumn.AllowEdit = false;
                col.Visible = true;
                col.MinWidth = 80;

                // Difference rows are keyed on the *_Differenz fields. Any other field of the
                // bound type keeps the default: visible, width 80 and no caption change.
                if (col.FieldName.Equals("EbSaldo_Differenz"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Differenz zum AB";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("EndSaldo_Differenz"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Differenz zum Saldo";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("BEZEICHNUNG"))
                {
                    col.MinWidth = 120;
                    col.Caption = "Bezeichnung";
                }
                else if (col.FieldName.Equals("KONTO"))
                {
                    col.MinWidth = 80;
                    col.AppearanceHeader.BackColor = System.Drawing.Color.LightYellow;
                    col.AppearanceCell.BackColor = System.Drawing.Color.LightYellow;
                    col.Caption = "Konto";
                }
            }
        }
        /// <summary>
        /// Same setup as Init_GridControl_Toolbox_Differenzen, applied to the WK-side difference
        /// view.
        /// </summary>
        private void Init_GridControl_WK_Differenzen()
        {
            gridView_WK_Differenzen.Appearance.HeaderPanel.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;

            foreach (GridColumn col in gridView_WK_Differenzen.Columns)
            {
                col.OptionsColumn.AllowEdit = false;
                col.Visible = true;
                col.MinWidth = 80;

                if (col.FieldName.Equals("EbSaldo_Differenz"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Differenz zum AB";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("EndSaldo_Differenz"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Differenz zum Saldo";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("BEZEICHNUNG"))
                {
                    col.MinWidth = 120;
                    col.Caption = "Bezeichnung";
                }
                else if (col.FieldName.Equals("KONTO"))
                {
                    col.MinWidth = 80;
                    col.AppearanceHeader.BackColor = System.Drawing.Color.LightYellow;
                    col.AppearanceCell.BackColor = System.Drawing.Color.LightYellow;
                    col.Caption = "Konto";
                }
            }
        }
        /// <summary>
        /// Same setup as Init_GridControl_Toolbox_NotFound, for WK accounts that are missing from
        /// the file's list.
        /// </summary>
        private void Init_GridControl_WK_NotFound()
        {
            gridView_WK_NotFound.Appearance.HeaderPanel.TextOptions.HAlignment = DevExpress.Utils.HorzAlignment.Center;

            foreach (GridColumn col in gridView_WK_NotFound.Columns)
            {
                col.OptionsColumn.AllowEdit = false;
                col.Visible = true;
                col.MinWidth = 80;

                if (col.FieldName.Equals("EbSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "AB";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("EndSaldo"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Saldo";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                }
                else if (col.FieldName.Equals("JvkzSoll"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Soll";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                    col.Visible = false;
                }
                else if (col.FieldName.Equals("JvkZHaben"))
                {
                    col.MinWidth = 90;
                    col.Caption = "Jahr Haben";
                    col.DisplayFormat.FormatType = DevExpress.Utils.FormatType.Numeric;
                    col.DisplayFormat.FormatString = "#,##0.00";
                    col.FilterMode = DevExpress.XtraGrid.ColumnFilterMode.DisplayText;
                    col.Visible = false;
                }
                else if (col.FieldName.Equals("BEZEICHNUNG"))
                {
                    col.MinWidth = 120;
                    col.Caption = "Bezeichnung";
                }
                else if (col.FieldName.Equals("KONTO"))
                {
                    col.MinWidth = 80;
                    col.AppearanceHeader.BackColor = System.Drawing.Color.LightYellow;
                    col.AppearanceCell.BackColor = System.Drawing.Color.LightYellow;
                    col.Caption = "Konto";
                }
            }
        }

        /// <summary>
        /// This resets the form to the state after client loading: only client search is enabled,
        /// and all grids and manager lists are emptied.
        /// </summary>
        private void bar_Btn_New_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
        {
            // The file path in bar_Txt_Datei is kept on purpose, so the next file dialog opens in
            // the last used folder.
            bar_Txt_Mandant.EditValue = string.Empty;   
            // Re-enabling client search is the only way back to a new run after Action disabled
            // it.
            bar_Btn_Search_Mandant.Enabled = true;
            bar_Cbx_Jahr.EditValue = string.Empty;
            // The year entries belong to the previous client. The next client search refills them.
            repositoryItemComboBox_Jahr.Items.Clear();
            bar_Cbx_Jahr.Enabled = false;
            bar_Btn_Open_File.Enabled = false;
            bar_Btn_New.Enabled = false;
            bar_Btn_Save.Enabled = false;

            // Unbinding empties every grid on screen. Action rebinds all nine grids on the next
            // run.
            gridControl_Toolbox_Alle.DataSource = null;
            gridControl_Toolbox_Differenzen.DataSource = null;
            gridControl_Toolbox_NotFound.DataSource = null;

            gridControl_WK_Alle.DataSource = null;
            gridControl_WK_Debitoren.DataSource = null;
            gridControl_WK_Differenzen.DataSource = null;
            gridControl_WK_Kreditoren.DataSource = null;
            gridControl_WK_NotFound.DataSource = null;
            gridControl_WK_Sachkonten.DataSource = null;

            // Clearing here keeps the next run from appending to the old rows, because Datenabrufe
            // only adds to these lists.
            manager.list_Salden_Sachkonten.Clear();
            manager.list_Salden_Debitoren.Clear();
            manager.list_Salden_Kreditoren.Clear();
            manager.list_Salden_Alle.Clear();
            manager.list_Salden_DesktopToolbox.Clear();
            manager.list_Salden_Differenzen_Toolbox_WK.Clear();
            manager.list_Salden_NotFound_Toolbox_WK.Clear();
            manager.list_Salden_Differenzen_WK_Toolbox.Clear();
            manager.list_Salden_NotFound_WK_Toolbox.Clear();
            // With both dictionaries empty, the rule in Datenabrufe that the first record for a
            // KONTO wins starts over for the next client.
            manager.Dict_Konten_Toolbox.Clear();
            manager.Dict_Konten_WK.Clear();
            // The fiscal year list is refilled by the next client search.
            manager.Liste_wirtschaftsjahreString.Clear();
            // The search dialog reads _Mandantenauswahl_Search, which is not cleared here. The
            // client list therefore stays available after a reset.
            manager.ListMandantenauswahl.Clear();
        }

        /// <summary>
        /// Opens the search on the shared client list. For a chosen client, it loads that client's
        /// fiscal years into the year box.
        /// </summary>
        private void bar_Btn_Search_Mandant_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
        {
            using FormMandantSearch fms = new(_Mandantenauswahl_Search);

            // The dialog is modal. Its result is not checked, so the outcome is judged only by
            // Nummer_Mandant after the dialog closes.
            fms.ShowDialog();

            // For example, 1001 passes both checks below, while 0 or a negative number stops at
            // the second one.
            string nummerMandant = fms.Nummer_Mandant.ToString() ;
            // A value that is not a positive number leaves the current client and the year list
            // unchanged.
            if (long.TryParse(nummerMandant, out _))
                if (Convert.ToInt64(nummerMandant) > 0)
                {
                    // Shown as, for example, "1001 | Example" in the read-only client field.
                    bar_Txt_Mandant.EditValue = fms.Nummer_Mandant + " | " + fms.Bezeichnung_Mandant;
                    // From here on, Datenabrufe and the fiscal year queries use this number.
                    faktoren.Mandant_Nummer = Convert.ToInt64(nummerMandant);

                    // Kalenderjahre
                    repositoryItemComboBox_Jahr.Items.Clear();
                    // In this environment the manager fills Liste_wirtschaftsjahreString from
                    // faktoren.
                    if (_Umgebung == "addison")
                        manager.WirtschaftsJahreMandant(faktoren);
                    // For "akte" the list is replaced by the second source's result for this
                    // client.
                    if (_Umgebung == "akte")
                        manager.Liste_wirtschaftsjahreString = _SaldenAkteDALTETEC.GetWJMandant(faktoren.Mandant_Nummer);

                    // With no fiscal years, the year, file and "Neu" controls stay disabled, so no
                    // comparison can be started for this client.
                    if (manager.Liste_wirtschaftsjahreString.Count > 0)
                    {
                        // Entries are added as given. FaktorenErmitteln later expects each one in
                        // the "start-end" form.
                        foreach (string wj in manager.Liste_wirtschaftsjahreString)
                        {
                            repositoryItemComboBox_Jahr.Items.Add(wj);
                        }
                        // The first fiscal year is preselected, so a file can be chosen without
                        // touching the year box.
                        bar_Cbx_Jahr.EditValue = manager.Liste_wirtschaftsjahreString.First();

                        // These enable the file step. Choosing a file then starts the run.
                        bar_Cbx_Jahr.Enabled = true;
                        bar_Btn_Open_File.Enabled = true;
                        bar_StaticItem_Datei.Enabled = true;
                        bar_Btn_New.Enabled = true;
                    }
                }
        }

        /// <summary>
        /// A double-click on the file label is a second way to open the file dialog and start a
        /// run.
        /// </summary>
        private void bar_StaticItem_Datei_ItemDoubleClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
        {
            Import_Saldendatei();

        }


        /// <summary>
        /// The open button starts the same dialog and run as the file label.
        /// </summary>
        private void bar_Btn_Open_File_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
        {
            Import_Saldendatei();
        }

        /// <summary>
        /// Opens the PDF manual. Any failure to start it, such as a missing file, ends in the same
        /// message.
        /// </summary>
        private void bar_Btn_Help_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
        {
            // The manual is expected under the program folder. Process.Start opens it with the
            // program associated with PDF.
            string filepath = Path.Combine(Application.StartupPath, "desktoptoolbox", "Config", "desktoptools_saldenabgleich.pdf");
            try
            {
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(filepath) { UseShellExecute = true });
            }
            catch (Exception)
            {
                MessageBox.Show("Dokumentation nicht vorhanden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }

            
        }

        /// <summary>
        /// Wired to the year box but empty. The selected year is read only when a run starts, in
        /// FaktorenErmitteln.
        /// </summary>
        private void bar_Cbx_Jahr_EditValueChanged(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Exports the result grids when there is anything to export. Otherwise only a note is
        /// shown.
        /// </summary>
        private void bar_Btn_Save_ItemClick(object sender, DevExpress.XtraBars.ItemClickEventArgs e)
        {
            // Single | evaluates all four counts; the result equals ||. Export runs only if at
            // least one difference or not-found list has rows.
            if(manager.list_Salden_NotFound_Toolbox_WK.Count > 0 | manager.list_Salden_NotFound_WK_Toolbox.Count > 0
                | manager.list_Salden_Differenzen_Toolbox_WK.Count > 0 | manager.list_Salden_Differenzen_WK_Toolbox.Count > 0)
            {
                // Export Excel
                ExportExcel();
            }
            else
            {
                MessageBox.Show("Keine Differenzen zum Speichern vorhanden", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
        }

        /// <summary>
        /// Writes one xlsx file per non-empty result list into faktoren.Path_Import, the folder of
        /// the chosen file. It then lists the written names in a message.
        /// </summary>
        private void ExportExcel()
        {
            // The file name is built from the client number and both dates in the current short
            // date format. For example: Saldenabgleich_M1001_01.01.2023_31.12.2023.
            string Dateiname = string.Format("Saldenabgleich_M{0}_{1}_{2}", faktoren.Mandant_Nummer, faktoren.Jahr_Von.ToShortDateString(), faktoren.Jahr_Bis.ToShortDateString());
            // Collects the written file names, one per line, for the closing message.
            string export_Dateinamen = "";

            // The "Fehlt_in_WK" file holds the imported rows that have no WK match; the
            // "Fehlt_in_Toolbox" file holds the reverse.
            if (manager.list_Salden_NotFound_Toolbox_WK.Count > 0)
            {
                // Only this first name has no leading line break. If this list is empty, the shown
                // file list starts with a newline.
                export_Dateinamen = Dateiname + "_Fehlt_in_WK.xlsx";
                // For example, this writes
                // Saldenabgleich_M1001_01.01.2023_31.12.2023_Fehlt_in_WK.xlsx from the file-side
                // not-found grid.
                gridControl_Toolbox_NotFound.ExportToXlsx(faktoren.Path_Import + @"\\" + Dateiname + "_Fehlt_in_WK.xlsx");
            }
            // This file holds the file-side rows whose balances differ from WK.
            if (manager.list_Salden_Differenzen_Toolbox_WK.Count > 0)
            {
                export_Dateinamen = export_Dateinamen + Environment.NewLine + Dateiname + "_Diff_in_WK.xlsx";
                gridControl_Toolbox_Differenzen.ExportToXlsx(faktoren.Path_Import + @"\\" + Dateiname + "_Diff_in_WK.xlsx");
            }
            // This file holds the WK accounts that are missing from the file's list.
            if (manager.list_Salden_NotFound_WK_Toolbox.Count > 0)
            {
                export_Dateinamen = export_Dateinamen + Environment.NewLine + Dateiname + "_Fehlt_in_Toolbox.xlsx";
                gridControl_WK_NotFound.ExportToXlsx(faktoren.Path_Import + @"\\" + Dateiname + "_Fehlt_in_Toolbox.xlsx");
            }
            // This file holds the WK rows whose balances differ from the file's list.
            if (manager.list_Salden_Differenzen_WK_Toolbox.Count > 0)
            {
                export_Dateinamen = export_Dateinamen + Environment.NewLine + Dateiname + "_Diff_in_Toolbox.xlsx";
                gridControl_WK_Differenzen.ExportToXlsx(faktoren.Path_Import + @"\\" + Dateiname + "_Diff_in_Toolbox.xlsx");
            }

            // The paths are listed as directory plus file names, one per line, so the user can
            // find every file that was written.
            MessageBox.Show("Prüfung gespeichert unter " + Environment.NewLine + Environment.NewLine + Environment.NewLine 
                + faktoren.Path_Import + Environment.NewLine + export_Dateinamen, "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <summary>
        /// Owns the bar manager and its items. Dispose releases this container.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private DevExpress.XtraBars.BarManager barManager1;
        private DevExpress.XtraBars.Bar bar_Top;
        private DevExpress.XtraBars.Bar bar3;
        private DevExpress.XtraBars.BarDockControl barDockControlTop;
        private DevExpress.XtraBars.BarDockControl barDockControlBottom;
        private DevExpress.XtraBars.BarDockControl barDockControlLeft;
        private DevExpress.XtraBars.BarDockControl barDockControlRight;
        private DevExpress.XtraBars.BarButtonItem bar_Btn_New;
        private DevExpress.XtraBars.BarStaticItem bar_StaticItem_Lbl_Mandant;
        private DevExpress.XtraBars.BarEditItem bar_EditItem_Mandant;
        /// <summary>
        /// The constructor sets _Mandantenauswahl_Search as its data source, with Bezeichnung shown
        /// and Nummer stored.
        /// </summary>
        private DevExpress.XtraEditors.Repository.RepositoryItemLookUpEdit repositoryItemLookUpEdit_Mandant;
        private DevExpress.XtraEditors.Repository.RepositoryItemHypertextLabel repositoryItemHypertextLabel1;
        private DevExpress.XtraEditors.Repository.RepositoryItemTextEdit repositoryItemTextEdit1;
        private DevExpress.XtraBars.BarStaticItem bar_StaticItem_Jahr;
        private DevExpress.XtraBars.BarEditItem barEditItem4;
        private DevExpress.XtraEditors.Repository.RepositoryItemComboBox repositoryItemComboBox1;
        private DevExpress.XtraBars.BarStaticItem bar_StaticItem_Datei;
        /// <summary>
        /// Holds the chosen file path. Import_Saldendatei and FaktorenErmitteln both read it.
        /// </summary>
        private DevExpress.XtraBars.BarEditItem bar_Txt_Datei;
        private DevExpress.XtraEditors.Repository.RepositoryItemTextEdit repositoryItemTextEdit_Datei;
        private DevExpress.XtraBars.BarButtonItem bar_Btn_Open_File;
        /// <summary>
        /// Holds seven pages. The first, "WK -&gt; Toolbox", is selected at start.
        /// </summary>
        private DevExpress.XtraBars.Navigation.TabPane tabPane1;
        private DevExpress.XtraBars.Navigation.TabNavigationPage Tp_WK_Differenzen;
        private DevExpress.XtraBars.Navigation.TabNavigationPage Tp_Toolbox_Differenzen;
        private DevExpress.XtraGrid.GridControl gridControl_WK_Differenzen;
        private GridView gridView_WK_Differenzen;
        private DevExpress.XtraGrid.GridControl gridControl_Toolbox_Differenzen;
        private GridView gridView_Toolbox_Differenzen;
        /// <summary>
        /// Its EditValue is the selected fiscal year string that FaktorenErmitteln splits on '-'.
        /// </summary>
        private DevExpress.XtraBars.BarEditItem bar_Cbx_Jahr;
        private DevExpress.XtraEditors.Repository.RepositoryItemComboBox repositoryItemComboBox_Jahr;
        private DevExpress.XtraBars.BarButtonItem bar_Btn_Help;
        private DevExpress.XtraBars.Navigation.TabNavigationPage Tp_WK_Sachkonten;
        private DevExpress.XtraBars.Navigation.TabNavigationPage Tp_WK_Debitoren;
        private DevExpress.XtraBars.Navigation.TabNavigationPage Tp_WK_Kreditoren;
        private DevExpress.XtraGrid.GridControl gridControl_WK_Sachkonten;
        private GridView gridView_WK_Sachkonten;
        private DevExpress.XtraGrid.GridControl gridControl_WK_Debitoren;
        private GridView gridView_WK_Debitoren;
        private DevExpress.XtraGrid.GridControl gridControl_WK_Kreditoren;
        private GridView gridView_WK_Kreditoren;
        private DevExpress.XtraBars.Navigation.TabNavigationPage Tp_WK_Alle_Konten;
        private DevExpress.XtraBars.Navigation.TabNavigationPage Tp_Toolbox_Saldenliste;
        private DevExpress.XtraGrid.GridControl gridControl_WK_Alle;
        private GridView gridView_WK_Alle;
        private DevExpress.XtraGrid.GridControl gridControl_Toolbox_Alle;
        private GridView gridView_Toolbox_Alle;
        private GroupControl groupControl2;
        private GroupControl groupControl1;
        private DevExpress.XtraGrid.GridControl gridControl_Toolbox_NotFound;
        private GridView gridView_Toolbox_NotFound;
        private GroupControl groupControl4;
        private DevExpress.XtraGrid.GridControl gridControl_WK_NotFound;
        private GridView gridView_WK_NotFound;
        private GroupControl groupControl3;
        /// <summary>
        /// Read-only field that shows the chosen client as number and name.
        /// </summary>
        private DevExpress.XtraBars.BarEditItem bar_Txt_Mandant;
        private DevExpress.XtraEditors.Repository.RepositoryItemTextEdit repositoryItemTextEdit_Mandant;
        /// <summary>
        /// Disabled by Action and enabled again by Neu.
        /// </summary>
        private DevExpress.XtraBars.BarButtonItem bar_Btn_Search_Mandant;
        /// <summary>
        /// Enabled by Action and disabled again by Neu.
        /// </summary>
        private DevExpress.XtraBars.BarButtonItem bar_Btn_Save;

        /// <summary>
        /// Disposes the designer components only on an explicit dispose, then lets the base form
        /// release the rest.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // components owns the bar manager and the items created with it, so disposing it
            // releases them.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            // Runs in both cases, including a call where disposing is false.
            base.Dispose(disposing);
        }

        /// <summary>
        /// This is the designer layout. Every BeginInit and SuspendLayout above has a matching
        /// EndInit and ResumeLayout at the end.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(FormMain));
            barManager1 = new DevExpress.XtraBars.BarManager(components);
            bar_Top = new DevExpress.XtraBars.Bar();
            bar_Btn_New = new DevExpress.XtraBars.BarButtonItem();
            bar_Btn_Save = new DevExpress.XtraBars.BarButtonItem();
            bar_StaticItem_Lbl_Mandant = new DevExpress.XtraBars.BarStaticItem();
            bar_Txt_Mandant = new DevExpress.XtraBars.BarEditItem();
            repositoryItemTextEdit_Mandant = new DevExpress.XtraEditors.Repository.RepositoryItemTextEdit();
            bar_Btn_Search_Mandant = new DevExpress.XtraBars.BarButtonItem();
            bar_StaticItem_Jahr = new DevExpress.XtraBars.BarStaticItem();
            bar_Cbx_Jahr = new DevExpress.XtraBars.BarEditItem();
            repositoryItemComboBox_Jahr = new DevExpress.XtraEditors.Repository.RepositoryItemComboBox();
            barEditItem4 = new DevExpress.XtraBars.BarEditItem();
            bar_StaticItem_Datei = new DevExpress.XtraBars.BarStaticItem();
            bar_Txt_Datei = new DevExpress.XtraBars.BarEditItem();
            repositoryItemTextEdit_Datei = new DevExpress.XtraEditors.Repository.RepositoryItemTextEdit();
            bar_Btn_Open_File = new DevExpress.XtraBars.BarButtonItem();
            bar_Btn_Help = new DevExpress.XtraBars.BarButtonItem();
            bar3 = new DevExpress.XtraBars.Bar();
            barDockControlTop = new DevExpress.XtraBars.BarDockControl();
            barDockControlBottom = new DevExpress.XtraBars.BarDockControl();
            barDockControlLeft = new DevExpress.XtraBars.BarDockControl();
            barDockControlRight = new DevExpress.XtraBars.BarDockControl();
            bar_EditItem_Mandant = new DevExpress.XtraBars.BarEditItem();
            repositoryItemTextEdit1 = new DevExpress.XtraEditors.Repository.RepositoryItemTextEdit();
            repositoryItemLookUpEdit_Mandant = new DevExpress.XtraEditors.Repository.RepositoryItemLookUpEdit();
            repositoryItemHypertextLabel1 = new DevExpress.XtraEditors.Repository.RepositoryItemHypertextLabel();
            repositoryItemComboBox1 = new DevExpress.XtraEditors.Repository.RepositoryItemComboBox();
            tabPane1 = new DevExpress.XtraBars.Navigation.TabPane();
            Tp_WK_Differenzen = new DevExpress.XtraBars.Navigation.TabNavigationPage();
            groupControl4 = new GroupControl();
            gridControl_WK_NotFound = new DevExpress.XtraGrid.GridControl();
            gridView_WK_NotFound = new GridView();
            groupControl3 = new GroupControl();
            gridControl_WK_Differenzen = new DevExpress.XtraGrid.GridControl();
            gridView_WK_Differenzen = new GridView();
            Tp_Toolbox_Differenzen = new DevExpress.XtraBars.Navigation.TabNavigationPage();
            groupControl2 = new GroupControl();
            gridControl_Toolbox_NotFound = new DevExpress.XtraGrid.GridControl();
            gridView_Toolbox_NotFound = new GridView();
            groupControl1 = new GroupControl();
            gridControl_Toolbox_Differenzen = new DevExpress.XtraGrid.GridControl();
            gridView_Toolbox_Differenzen = new GridView();
            Tp_WK_Sachkonten = new DevExpress.XtraBars.Navigation.TabNavigationPage();
            gridControl_WK_Sachkonten = new DevExpress.XtraGrid.GridControl();
            gridView_WK_Sachkonten = new GridView();
            Tp_WK_Debitoren = new DevExpress.XtraBars.Navigation.TabNavigationPage();
            gridControl_WK_Debitoren = new DevExpress.XtraGrid.GridControl();
            gridView_WK_Debitoren = new GridView();
            Tp_WK_Kreditoren = new DevExpress.XtraBars.Navigation.TabNavigationPage();
            gridControl_WK_Kreditoren = new DevExpress.XtraGrid.GridControl();
            gridView_WK_Kreditoren = new GridView();
            Tp_WK_Alle_Konten = new DevExpress.XtraBars.Navigation.TabNavigationPage();
            gridControl_WK_Alle = new DevExpress.XtraGrid.GridControl();
            gridView_WK_Alle = new GridView();
            Tp_Toolbox_Saldenliste = new DevExpress.XtraBars.Navigation.TabNavigationPage();
            gridControl_Toolbox_Alle = new DevExpress.XtraGrid.GridControl();
            gridView_Toolbox_Alle = new GridView();
            ((System.ComponentModel.ISupportInitialize)barManager1).BeginInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemTextEdit_Mandant).BeginInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemComboBox_Jahr).BeginInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemTextEdit_Datei).BeginInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemTextEdit1).BeginInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemLookUpEdit_Mandant).BeginInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemHypertextLabel1).BeginInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemComboBox1).BeginInit();
            ((System.ComponentModel.ISupportInitialize)tabPane1).BeginInit();
            tabPane1.SuspendLayout();
            Tp_WK_Differenzen.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)groupControl4).BeginInit();
            groupControl4.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_NotFound).BeginInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_NotFound).BeginInit();
            ((System.ComponentModel.ISupportInitialize)groupControl3).BeginInit();
            groupControl3.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_Differenzen).BeginInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_Differenzen).BeginInit();
            Tp_Toolbox_Differenzen.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)groupControl2).BeginInit();
            groupControl2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)gridControl_Toolbox_NotFound).BeginInit();
            ((System.ComponentModel.ISupportInitialize)gridView_Toolbox_NotFound).BeginInit();
            ((System.ComponentModel.ISupportInitialize)groupControl1).BeginInit();
            groupControl1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)gridControl_Toolbox_Differenzen).BeginInit();
            ((System.ComponentModel.ISupportInitialize)gridView_Toolbox_Differenzen).BeginInit();
            Tp_WK_Sachkonten.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_Sachkonten).BeginInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_Sachkonten).BeginInit();
            Tp_WK_Debitoren.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_Debitoren).BeginInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_Debitoren).BeginInit();
            Tp_WK_Kreditoren.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_Kreditoren).BeginInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_Kreditoren).BeginInit();
            Tp_WK_Alle_Konten.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_Alle).BeginInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_Alle).BeginInit();
            Tp_Toolbox_Saldenliste.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)gridControl_Toolbox_Alle).BeginInit();
            ((System.ComponentModel.ISupportInitialize)gridView_Toolbox_Alle).BeginInit();
            SuspendLayout();
            // 
            // barManager1
            // 
            barManager1.Bars.AddRange(new DevExpress.XtraBars.Bar[] { bar_Top, bar3 });
            barManager1.DockControls.Add(barDockControlTop);
            barManager1.DockControls.Add(barDockControlBottom);
            barManager1.DockControls.Add(barDockControlLeft);
            barManager1.DockControls.Add(barDockControlRight);
            barManager1.Form = this;
            barManager1.Items.AddRange(new DevExpress.XtraBars.BarItem[] { bar_Btn_New, bar_StaticItem_Lbl_Mandant, bar_EditItem_Mandant, bar_StaticItem_Jahr, barEditItem4, bar_StaticItem_Datei, bar_Txt_Datei, bar_Btn_Open_File, bar_Cbx_Jahr, bar_Btn_Help, bar_Txt_Mandant, bar_Btn_Search_Mandant, bar_Btn_Save });
            barManager1.MainMenu = bar_Top;
            barManager1.MaxItemId = 21;
            barManager1.RepositoryItems.AddRange(new DevExpress.XtraEditors.Repository.RepositoryItem[] { repositoryItemTextEdit1, repositoryItemLookUpEdit_Mandant, repositoryItemHypertextLabel1, repositoryItemComboBox1, repositoryItemTextEdit_Datei, repositoryItemComboBox_Jahr, repositoryItemTextEdit_Mandant });
            barManager1.StatusBar = bar3;
            // 
            // bar_Top
            // 
            bar_Top.BarName = "Hauptmenue";
            bar_Top.CanDockStyle = DevExpress.XtraBars.BarCanDockStyle.Top;
            bar_Top.DockCol = 0;
            bar_Top.DockRow = 0;
            bar_Top.DockStyle = DevExpress.XtraBars.BarDockStyle.Top;
            bar_Top.LinksPersistInfo.AddRange(new DevExpress.XtraBars.LinkPersistInfo[] {
                new DevExpress.XtraBars.LinkPersistInfo(bar_Btn_New),
                new DevExpress.XtraBars.LinkPersistInfo(bar_Btn_Save, true),
                new DevExpress.XtraBars.LinkPersistInfo(bar_StaticItem_Lbl_Mandant, true),
                new DevExpress.XtraBars.LinkPersistInfo(bar_Txt_Mandant),
                new DevExpress.XtraBars.LinkPersistInfo(bar_Btn_Search_Mandant),
                new DevExpress.XtraBars.LinkPersistInfo(bar_StaticItem_Jahr, true),
                new DevExpress.XtraBars.LinkPersistInfo(bar_Cbx_Jahr),
                new DevExpress.XtraBars.LinkPersistInfo(barEditItem4),
                new DevExpress.XtraBars.LinkPersistInfo(bar_StaticItem_Datei, true),
                new DevExpress.XtraBars.LinkPersistInfo(bar_Txt_Datei),
                new DevExpress.XtraBars.LinkPersistInfo(bar_Btn_Open_File),
                new DevExpress.XtraBars.LinkPersistInfo(bar_Btn_Help, true) });
            bar_Top.OptionsBar.AllowQuickCustomization = false;
            bar_Top.OptionsBar.DrawDragBorder = false;
            bar_Top.OptionsBar.MultiLine = true;
            bar_Top.OptionsBar.UseWholeRow = true;
            bar_Top.Text = "Hauptmenü";
            // 
            // bar_Btn_New
            // 
            bar_Btn_New.Caption = "Neu";
            bar_Btn_New.Id = 0;
            bar_Btn_New.ImageOptions.Image = (System.Drawing.Image)resources.GetObject("bar_Btn_New.ImageOptions.Image");
            bar_Btn_New.Name = "bar_Btn_New";
            bar_Btn_New.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(bar_Btn_New_ItemClick);
            // 
            // bar_Btn_Save
            // 
            bar_Btn_Save.Caption = "Prüfung speichern";
            bar_Btn_Save.Id = 20;
            bar_Btn_Save.ImageOptions.Image = (System.Drawing.Image)resources.GetObject("bar_Btn_Save.ImageOptions.Image");
            bar_Btn_Save.ImageOptions.LargeImage = (System.Drawing.Image)resources.GetObject("bar_Btn_Save.ImageOptions.LargeImage");
            bar_Btn_Save.Name = "bar_Btn_Save";
            bar_Btn_Save.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(bar_Btn_Save_ItemClick);
            // 
            // bar_StaticItem_Lbl_Mandant
            // 
            bar_StaticItem_Lbl_Mandant.Caption = "Mandant";
            bar_StaticItem_Lbl_Mandant.Id = 1;
            bar_StaticItem_Lbl_Mandant.LeftIndent = 5;
            bar_StaticItem_Lbl_Mandant.Name = "bar_StaticItem_Lbl_Mandant";
            // 
            // bar_Txt_Mandant
            // 
            bar_Txt_Mandant.Caption = "Mandant";
            bar_Txt_Mandant.Edit = repositoryItemTextEdit_Mandant;
            bar_Txt_Mandant.Id = 17;
            bar_Txt_Mandant.Name = "bar_Txt_Mandant";
            bar_Txt_Mandant.Size = new System.Drawing.Size(150, 0);
            // 
            // repositoryItemTextEdit_Mandant
            // 
            repositoryItemTextEdit_Mandant.AutoHeight = false;
            repositoryItemTextEdit_Mandant.Name = "repositoryItemTextEdit_Mandant";
            repositoryItemTextEdit_Mandant.ReadOnly = true;
            // 
            // bar_Btn_Search_Mandant
            // 
            bar_Btn_Search_Mandant.Caption = "Mandantenauswahl";
            bar_Btn_Search_Mandant.Id = 18;
            bar_Btn_Search_Mandant.ImageOptions.Image = (System.Drawing.Image)resources.GetObject("bar_Btn_Search_Mandant.ImageOptions.Image");
            bar_Btn_Search_Mandant.ImageOptions.LargeImage = (System.Drawing.Image)resources.GetObject("bar_Btn_Search_Mandant.ImageOptions.LargeImage");
            bar_Btn_Search_Mandant.Name = "bar_Btn_Search_Mandant";
            bar_Btn_Search_Mandant.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(bar_Btn_Search_Mandant_ItemClick);
            // 
            // bar_StaticItem_Jahr
            // 
            bar_StaticItem_Jahr.Caption = "Jahr";
            bar_StaticItem_Jahr.Id = 5;
            bar_StaticItem_Jahr.LeftIndent = 5;
            bar_StaticItem_Jahr.Name = "bar_StaticItem_Jahr";
            // 
            // bar_Cbx_Jahr
            // 
            bar_Cbx_Jahr.Caption = "Jahr";
            bar_Cbx_Jahr.Edit = repositoryItemComboBox_Jahr;
            bar_Cbx_Jahr.Id = 14;
            bar_Cbx_Jahr.Name = "bar_Cbx_Jahr";
            bar_Cbx_Jahr.Size = new System.Drawing.Size(170, 0);
            bar_Cbx_Jahr.EditValueChanged += new EventHandler(bar_Cbx_Jahr_EditValueChanged);
            // 
            // repositoryItemComboBox_Jahr
            // 
            repositoryItemComboBox_Jahr.AutoHeight = false;
            repositoryItemComboBox_Jahr.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo) });
            repositoryItemComboBox_Jahr.Name = "repositoryItemComboBox_Jahr";
            repositoryItemComboBox_Jahr.TextEditStyle = DevExpress.XtraEditors.Controls.TextEditStyles.DisableTextEditor;
            // 
            // barEditItem4
            // 
            barEditItem4.Edit = null;
            barEditItem4.Id = 12;
            barEditItem4.Name = "barEditItem4";
            // 
            // bar_StaticItem_Datei
            // 
            bar_StaticItem_Datei.Caption = "Datei";
            bar_StaticItem_Datei.Id = 7;
            bar_StaticItem_Datei.LeftIndent = 5;
            bar_StaticItem_Datei.Name = "bar_StaticItem_Datei";
            bar_StaticItem_Datei.ItemDoubleClick += new DevExpress.XtraBars.ItemClickEventHandler(bar_StaticItem_Datei_ItemDoubleClick);
            // 
            // bar_Txt_Datei
            // 
            bar_Txt_Datei.Caption = "Saldendatei";
            bar_Txt_Datei.Edit = repositoryItemTextEdit_Datei;
            bar_Txt_Datei.Id = 8;
            bar_Txt_Datei.Name = "bar_Txt_Datei";
            bar_Txt_Datei.Size = new System.Drawing.Size(220, 0);
            // 
            // repositoryItemTextEdit_Datei
            // 
            repositoryItemTextEdit_Datei.AutoHeight = false;
            repositoryItemTextEdit_Datei.Name = "repositoryItemTextEdit_Datei";
            // 
            // bar_Btn_Open_File
            // 
            bar_Btn_Open_File.Caption = "Saldenliste auswählen";
            bar_Btn_Open_File.Id = 9;
            bar_Btn_Open_File.ImageOptions.Image = (System.Drawing.Image)resources.GetObject("bar_Btn_Open_File.ImageOptions.Image");
            bar_Btn_Open_File.Name = "bar_Btn_Open_File";
            bar_Btn_Open_File.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(bar_Btn_Open_File_ItemClick);
            // 
            // bar_Btn_Help
            // 
            bar_Btn_Help.Caption = "Hilfe";
            bar_Btn_Help.Id = 15;
            bar_Btn_Help.ImageOptions.Image = (System.Drawing.Image)resources.GetObject("bar_Btn_Help.ImageOptions.Image");
            bar_Btn_Help.Name = "bar_Btn_Help";
            bar_Btn_Help.ItemClick += new DevExpress.XtraBars.ItemClickEventHandler(bar_Btn_Help_ItemClick);
            // 
            // bar3
            // 
            bar3.BarName = "Statusleiste";
            bar3.CanDockStyle = DevExpress.XtraBars.BarCanDockStyle.Bottom;
            bar3.DockCol = 0;
            bar3.DockRow = 0;
            bar3.DockStyle = DevExpress.XtraBars.BarDockStyle.Bottom;
            bar3.OptionsBar.AllowQuickCustomization = false;
            bar3.OptionsBar.DrawDragBorder = false;
            bar3.OptionsBar.UseWholeRow = true;
            bar3.Text = "Statusleiste";
            bar3.Visible = false;
            // 
            // barDockControlTop
            // 
            barDockControlTop.CausesValidation = false;
            barDockControlTop.Dock = DockStyle.Top;
            barDockControlTop.Location = new System.Drawing.Point(0, 0);
            barDockControlTop.Manager = barManager1;
            barDockControlTop.Size = new System.Drawing.Size(880, 24);
            // 
            // barDockControlBottom
            // 
            barDockControlBottom.CausesValidation = false;
            barDockControlBottom.Dock = DockStyle.Bottom;
            barDockControlBottom.Location = new System.Drawing.Point(0, 567);
            barDockControlBottom.Manager = barManager1;
            barDockControlBottom.Size = new System.Drawing.Size(880, 20);
            // 
            // barDockControlLeft
            // 
            barDockControlLeft.CausesValidation = false;
            barDockControlLeft.Dock = DockStyle.Left;
            barDockControlLeft.Location = new System.Drawing.Point(0, 24);
            barDockControlLeft.Manager = barManager1;
            barDockControlLeft.Size = new System.Drawing.Size(0, 543);
            // 
            // barDockControlRight
            // 
            barDockControlRight.CausesValidation = false;
            barDockControlRight.Dock = DockStyle.Right;
            barDockControlRight.Location = new System.Drawing.Point(880, 24);
            barDockControlRight.Manager = barManager1;
            barDockControlRight.Size = new System.Drawing.Size(0, 543);
            // 
            // bar_EditItem_Mandant
            // 
            bar_EditItem_Mandant.Edit = null;
            bar_EditItem_Mandant.Id = 19;
            bar_EditItem_Mandant.Name = "bar_EditItem_Mandant";
            // 
            // repositoryItemTextEdit1
            // 
            repositoryItemTextEdit1.AutoHeight = false;
            repositoryItemTextEdit1.Name = "repositoryItemTextEdit1";
            // 
            // repositoryItemLookUpEdit_Mandant
            // 
            repositoryItemLookUpEdit_Mandant.Name = "repositoryItemLookUpEdit_Mandant";
            // 
            // repositoryItemHypertextLabel1
            // 
            repositoryItemHypertextLabel1.Name = "repositoryItemHypertextLabel1";
            // 
            // repositoryItemComboBox1
            // 
            repositoryItemComboBox1.AutoHeight = false;
            repositoryItemComboBox1.Buttons.AddRange(new DevExpress.XtraEditors.Controls.EditorButton[] { new DevExpress.XtraEditors.Controls.EditorButton(DevExpress.XtraEditors.Controls.ButtonPredefines.Combo) });
            repositoryItemComboBox1.Name = "repositoryItemComboBox1";
            // 
            // tabPane1
            // 
            tabPane1.AppearanceButton.Hovered.BorderColor = System.Drawing.Color.LightSteelBlue;
            tabPane1.AppearanceButton.Hovered.Options.UseBorderColor = true;
            tabPane1.AppearanceButton.Pressed.Font = new System.Drawing.Font("Tahoma", 8.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
            tabPane1.AppearanceButton.Pressed.ForeColor = System.Drawing.Color.DodgerBlue;
            tabPane1.AppearanceButton.Pressed.Options.UseFont = true;
            tabPane1.AppearanceButton.Pressed.Options.UseForeColor = true;
            tabPane1.Controls.Add(Tp_WK_Differenzen);
            tabPane1.Controls.Add(Tp_Toolbox_Differenzen);
            tabPane1.Controls.Add(Tp_WK_Sachkonten);
            tabPane1.Controls.Add(Tp_WK_Debitoren);
            tabPane1.Controls.Add(Tp_WK_Kreditoren);
            tabPane1.Controls.Add(Tp_WK_Alle_Konten);
            tabPane1.Controls.Add(Tp_Toolbox_Saldenliste);
            tabPane1.Location = new System.Drawing.Point(0, 30);
            tabPane1.Name = "tabPane1";
            tabPane1.Pages.AddRange(new DevExpress.XtraBars.Navigation.NavigationPageBase[] { Tp_WK_Differenzen, Tp_Toolbox_Differenzen, Tp_WK_Sachkonten, Tp_WK_Debitoren, Tp_WK_Kreditoren, Tp_WK_Alle_Konten, Tp_Toolbox_Saldenliste });
            tabPane1.RegularSize = new System.Drawing.Size(873, 551);
            tabPane1.SelectedPage = Tp_WK_Differenzen;
            tabPane1.Size = new System.Drawing.Size(873, 551);
            tabPane1.TabIndex = 4;
            tabPane1.Text = "tabPane1";
            // 
            // Tp_WK_Differenzen
            // 
            Tp_WK_Differenzen.Caption = "WK -> Toolbox";
            Tp_WK_Differenzen.Controls.Add(groupControl4);
            Tp_WK_Differenzen.Controls.Add(groupControl3);
            Tp_WK_Differenzen.Name = "Tp_WK_Differenzen";
            Tp_WK_Differenzen.Size = new System.Drawing.Size(873, 518);
            // 
            // groupControl4
            // 
            groupControl4.Appearance.BorderColor = System.Drawing.Color.LightSteelBlue;
            groupControl4.Appearance.Options.UseBorderColor = true;
            groupControl4.Controls.Add(gridControl_WK_NotFound);
            groupControl4.Location = new System.Drawing.Point(3, 323);
            groupControl4.Name = "groupControl4";
            groupControl4.Size = new System.Drawing.Size(865, 190);
            groupControl4.TabIndex = 11;
            groupControl4.Text = "Nicht in der Saldenliste der Desktop Toolbox enthalten";
            // 
            // gridControl_WK_NotFound
            // 
            gridControl_WK_NotFound.Dock = DockStyle.Fill;
            gridControl_WK_NotFound.Location = new System.Drawing.Point(2, 23);
            gridControl_WK_NotFound.MainView = gridView_WK_NotFound;
            gridControl_WK_NotFound.MenuManager = barManager1;
            gridControl_WK_NotFound.Name = "gridControl_WK_NotFound";
            gridControl_WK_NotFound.Size = new System.Drawing.Size(861, 165);
            gridControl_WK_NotFound.TabIndex = 0;
            gridControl_WK_NotFound.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { gridView_WK_NotFound });
            // 
            // gridView_WK_NotFound
            // 
            gridView_WK_NotFound.GridControl = gridControl_WK_NotFound;
            gridView_WK_NotFound.Name = "gridView_WK_NotFound";
            // 
            // groupControl3
            // 
            groupControl3.Appearance.BorderColor = System.Drawing.Color.LightSteelBlue;
            groupControl3.Appearance.Options.UseBorderColor = true;
            groupControl3.Controls.Add(gridControl_WK_Differenzen);
            groupControl3.Location = new System.Drawing.Point(3, 3);
            groupControl3.Name = "groupControl3";
            groupControl3.Size = new System.Drawing.Size(867, 314);
            groupControl3.TabIndex = 10;
            groupControl3.Text = "Abweichungen";
            // 
            // gridControl_WK_Differenzen
            // 
            gridControl_WK_Differenzen.Dock = DockStyle.Fill;
            gridControl_WK_Differenzen.Location = new System.Drawing.Point(2, 23);
            gridControl_WK_Differenzen.MainView = gridView_WK_Differenzen;
            gridControl_WK_Differenzen.MenuManager = barManager1;
            gridControl_WK_Differenzen.Name = "gridControl_WK_Differenzen";
            gridControl_WK_Differenzen.Size = new System.Drawing.Size(863, 289);
            gridControl_WK_Differenzen.TabIndex = 9;
            gridControl_WK_Differenzen.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { gridView_WK_Differenzen });
            // 
            // gridView_WK_Differenzen
            // 
            gridView_WK_Differenzen.GridControl = gridControl_WK_Differenzen;
            gridView_WK_Differenzen.Name = "gridView_WK_Differenzen";
            // 
            // Tp_Toolbox_Differenzen
            // 
            Tp_Toolbox_Differenzen.Caption = "Toolbox -> WK";
            Tp_Toolbox_Differenzen.Controls.Add(groupControl2);
            Tp_Toolbox_Differenzen.Controls.Add(groupControl1);
            Tp_Toolbox_Differenzen.Name = "Tp_Toolbox_Differenzen";
            Tp_Toolbox_Differenzen.Size = new System.Drawing.Size(873, 518);
            // 
            // groupControl2
            // 
            groupControl2.Appearance.BorderColor = System.Drawing.Color.LightSteelBlue;
            groupControl2.Appearance.Options.UseBorderColor = true;
            groupControl2.Controls.Add(gridControl_Toolbox_NotFound);
            groupControl2.Location = new System.Drawing.Point(3, 323);
            groupControl2.Name = "groupControl2";
            groupControl2.Size = new System.Drawing.Size(863, 190);
            groupControl2.TabIndex = 2;
            groupControl2.Text = "Nicht in der Saldenliste von WK enthalten";
            // 
            // gridControl_Toolbox_NotFound
            // 
            gridControl_Toolbox_NotFound.Dock = DockStyle.Fill;
            gridControl_Toolbox_NotFound.Location = new System.Drawing.Point(2, 23);
            gridControl_Toolbox_NotFound.MainView = gridView_Toolbox_NotFound;
            gridControl_Toolbox_NotFound.MenuManager = barManager1;
            gridControl_Toolbox_NotFound.Name = "gridControl_Toolbox_NotFound";
            gridControl_Toolbox_NotFound.Size = new System.Drawing.Size(859, 165);
            gridControl_Toolbox_NotFound.TabIndex = 0;
            gridControl_Toolbox_NotFound.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { gridView_Toolbox_NotFound });
            // 
            // gridView_Toolbox_NotFound
            // 
            gridView_Toolbox_NotFound.GridControl = gridControl_Toolbox_NotFound;
            gridView_Toolbox_NotFound.Name = "gridView_Toolbox_NotFound";
            // 
            // groupControl1
            // 
            groupControl1.Appearance.BorderColor = System.Drawing.Color.LightSteelBlue;
            groupControl1.Appearance.Options.UseBorderColor = true;
            groupControl1.Controls.Add(gridControl_Toolbox_Differenzen);
            groupControl1.Location = new System.Drawing.Point(3, 3);
            groupControl1.Name = "groupControl1";
            groupControl1.Size = new System.Drawing.Size(865, 316);
            groupControl1.TabIndex = 1;
            groupControl1.Text = "Abweichungen";
            // 
            // gridControl_Toolbox_Differenzen
            // 
            gridControl_Toolbox_Differenzen.Dock = DockStyle.Fill;
            gridControl_Toolbox_Differenzen.Location = new System.Drawing.Point(2, 23);
            gridControl_Toolbox_Differenzen.MainView = gridView_Toolbox_Differenzen;
            gridControl_Toolbox_Differenzen.MenuManager = barManager1;
            gridControl_Toolbox_Differenzen.Name = "gridControl_Toolbox_Differenzen";
            gridControl_Toolbox_Differenzen.Size = new System.Drawing.Size(861, 291);
            gridControl_Toolbox_Differenzen.TabIndex = 0;
            gridControl_Toolbox_Differenzen.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { gridView_Toolbox_Differenzen });
            // 
            // gridView_Toolbox_Differenzen
            // 
            gridView_Toolbox_Differenzen.GridControl = gridControl_Toolbox_Differenzen;
            gridView_Toolbox_Differenzen.Name = "gridView_Toolbox_Differenzen";
            // 
            // Tp_WK_Sachkonten
            // 
            Tp_WK_Sachkonten.Caption = "WK Sachkonten";
            Tp_WK_Sachkonten.Controls.Add(gridControl_WK_Sachkonten);
            Tp_WK_Sachkonten.Name = "Tp_WK_Sachkonten";
            Tp_WK_Sachkonten.Size = new System.Drawing.Size(873, 518);
            // 
            // gridControl_WK_Sachkonten
            // 
            gridControl_WK_Sachkonten.Dock = DockStyle.Fill;
            gridControl_WK_Sachkonten.Location = new System.Drawing.Point(0, 0);
            gridControl_WK_Sachkonten.MainView = gridView_WK_Sachkonten;
            gridControl_WK_Sachkonten.MenuManager = barManager1;
            gridControl_WK_Sachkonten.Name = "gridControl_WK_Sachkonten";
            gridControl_WK_Sachkonten.Size = new System.Drawing.Size(873, 518);
            gridControl_WK_Sachkonten.TabIndex = 0;
            gridControl_WK_Sachkonten.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { gridView_WK_Sachkonten });
            // 
            // gridView_WK_Sachkonten
            // 
            gridView_WK_Sachkonten.GridControl = gridControl_WK_Sachkonten;
            gridView_WK_Sachkonten.Name = "gridView_WK_Sachkonten";
            // 
            // Tp_WK_Debitoren
            // 
            Tp_WK_Debitoren.Caption = "WK Debitoren";
            Tp_WK_Debitoren.Controls.Add(gridControl_WK_Debitoren);
            Tp_WK_Debitoren.Name = "Tp_WK_Debitoren";
            Tp_WK_Debitoren.Size = new System.Drawing.Size(804, 438);
            // 
            // gridControl_WK_Debitoren
            // 
            gridControl_WK_Debitoren.Dock = DockStyle.Fill;
            gridControl_WK_Debitoren.Location = new System.Drawing.Point(0, 0);
            gridControl_WK_Debitoren.MainView = gridView_WK_Debitoren;
            gridControl_WK_Debitoren.MenuManager = barManager1;
            gridControl_WK_Debitoren.Name = "gridControl_WK_Debitoren";
            gridControl_WK_Debitoren.Size = new System.Drawing.Size(804, 438);
            gridControl_WK_Debitoren.TabIndex = 0;
            gridControl_WK_Debitoren.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { gridView_WK_Debitoren });
            // 
            // gridView_WK_Debitoren
            // 
            gridView_WK_Debitoren.GridControl = gridControl_WK_Debitoren;
            gridView_WK_Debitoren.Name = "gridView_WK_Debitoren";
            // 
            // Tp_WK_Kreditoren
            // 
            Tp_WK_Kreditoren.Caption = "WK Kreditoren";
            Tp_WK_Kreditoren.Controls.Add(gridControl_WK_Kreditoren);
            Tp_WK_Kreditoren.Name = "Tp_WK_Kreditoren";
            Tp_WK_Kreditoren.Size = new System.Drawing.Size(804, 405);
            // 
            // gridControl_WK_Kreditoren
            // 
            gridControl_WK_Kreditoren.Dock = DockStyle.Fill;
            gridControl_WK_Kreditoren.Location = new System.Drawing.Point(0, 0);
            gridControl_WK_Kreditoren.MainView = gridView_WK_Kreditoren;
            gridControl_WK_Kreditoren.MenuManager = barManager1;
            gridControl_WK_Kreditoren.Name = "gridControl_WK_Kreditoren";
            gridControl_WK_Kreditoren.Size = new System.Drawing.Size(804, 405);
            gridControl_WK_Kreditoren.TabIndex = 0;
            gridControl_WK_Kreditoren.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { gridView_WK_Kreditoren });
            // 
            // gridView_WK_Kreditoren
            // 
            gridView_WK_Kreditoren.GridControl = gridControl_WK_Kreditoren;
            gridView_WK_Kreditoren.Name = "gridView_WK_Kreditoren";
            // 
            // Tp_WK_Alle_Konten
            // 
            Tp_WK_Alle_Konten.Caption = "WK Alle Konten";
            Tp_WK_Alle_Konten.Controls.Add(gridControl_WK_Alle);
            Tp_WK_Alle_Konten.Name = "Tp_WK_Alle_Konten";
            Tp_WK_Alle_Konten.Size = new System.Drawing.Size(804, 405);
            // 
            // gridControl_WK_Alle
            // 
            gridControl_WK_Alle.Dock = DockStyle.Fill;
            gridControl_WK_Alle.Location = new System.Drawing.Point(0, 0);
            gridControl_WK_Alle.MainView = gridView_WK_Alle;
            gridControl_WK_Alle.MenuManager = barManager1;
            gridControl_WK_Alle.Name = "gridControl_WK_Alle";
            gridControl_WK_Alle.Size = new System.Drawing.Size(804, 405);
            gridControl_WK_Alle.TabIndex = 0;
            gridControl_WK_Alle.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { gridView_WK_Alle });
            // 
            // gridView_WK_Alle
            // 
            gridView_WK_Alle.GridControl = gridControl_WK_Alle;
            gridView_WK_Alle.Name = "gridView_WK_Alle";
            // 
            // Tp_Toolbox_Saldenliste
            // 
            Tp_Toolbox_Saldenliste.Caption = "Toolbox Saldenliste";
            Tp_Toolbox_Saldenliste.Controls.Add(gridControl_Toolbox_Alle);
            Tp_Toolbox_Saldenliste.Name = "Tp_Toolbox_Saldenliste";
            Tp_Toolbox_Saldenliste.Size = new System.Drawing.Size(804, 405);
            // 
            // gridControl_Toolbox_Alle
            // 
            gridControl_Toolbox_Alle.Dock = DockStyle.Fill;
            gridControl_Toolbox_Alle.Location = new System.Drawing.Point(0, 0);
            gridControl_Toolbox_Alle.MainView = gridView_Toolbox_Alle;
            gridControl_Toolbox_Alle.MenuManager = barManager1;
            gridControl_Toolbox_Alle.Name = "gridControl_Toolbox_Alle";
            gridControl_Toolbox_Alle.Size = new System.Drawing.Size(804, 405);
            gridControl_Toolbox_Alle.TabIndex = 0;
            gridControl_Toolbox_Alle.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] { gridView_Toolbox_Alle });
            // 
            // gridView_Toolbox_Alle
            // 
            gridView_Toolbox_Alle.GridControl = gridControl_Toolbox_Alle;
            gridView_Toolbox_Alle.Name = "gridView_Toolbox_Alle";
            // 
            // FormMain
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(880, 587);
            Controls.Add(tabPane1);
            Controls.Add(barDockControlLeft);
            Controls.Add(barDockControlRight);
            Controls.Add(barDockControlBottom);
            Controls.Add(barDockControlTop);
            IconOptions.Image = (System.Drawing.Image)resources.GetObject("FormMain.IconOptions.Image");
            MaximizeBox = false;
            Name = "FormMain";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "Form1";
            ((System.ComponentModel.ISupportInitialize)barManager1).EndInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemTextEdit_Mandant).EndInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemComboBox_Jahr).EndInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemTextEdit_Datei).EndInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemTextEdit1).EndInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemLookUpEdit_Mandant).EndInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemHypertextLabel1).EndInit();
            ((System.ComponentModel.ISupportInitialize)repositoryItemComboBox1).EndInit();
            ((System.ComponentModel.ISupportInitialize)tabPane1).EndInit();
            tabPane1.ResumeLayout(false);
            Tp_WK_Differenzen.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)groupControl4).EndInit();
            groupControl4.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_NotFound).EndInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_NotFound).EndInit();
            ((System.ComponentModel.ISupportInitialize)groupControl3).EndInit();
            groupControl3.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_Differenzen).EndInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_Differenzen).EndInit();
            Tp_Toolbox_Differenzen.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)groupControl2).EndInit();
            groupControl2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)gridControl_Toolbox_NotFound).EndInit();
            ((System.ComponentModel.ISupportInitialize)gridView_Toolbox_NotFound).EndInit();
            ((System.ComponentModel.ISupportInitialize)groupControl1).EndInit();
            groupControl1.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)gridControl_Toolbox_Differenzen).EndInit();
            ((System.ComponentModel.ISupportInitialize)gridView_Toolbox_Differenzen).EndInit();
            Tp_WK_Sachkonten.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_Sachkonten).EndInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_Sachkonten).EndInit();
            Tp_WK_Debitoren.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_Debitoren).EndInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_Debitoren).EndInit();
            Tp_WK_Kreditoren.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_Kreditoren).EndInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_Kreditoren).EndInit();
            Tp_WK_Alle_Konten.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)gridControl_WK_Alle).EndInit();
            ((System.ComponentModel.ISupportInitialize)gridView_WK_Alle).EndInit();
            Tp_Toolbox_Saldenliste.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)gridControl_Toolbox_Alle).EndInit();
            ((System.ComponentModel.ISupportInitialize)gridView_Toolbox_Alle).EndInit();
            ResumeLayout(false);
            PerformLayout();
        }

    }
}
