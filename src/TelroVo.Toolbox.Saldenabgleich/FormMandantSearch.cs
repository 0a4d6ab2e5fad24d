/*
 * Shows a list of Mandanten in a read-only, filterable grid so the user can pick one. The list
 * constructor binds the rows and styles the columns. A double-click on a row or the Übernehmen
 * button copies the focused row's Nummer and Bezeichnung into public properties and closes the
 * form. The caller reads those properties after the form closes.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using DevExpress.XtraEditors;
using DevExpress.XtraGrid;
using DevExpress.XtraGrid.Columns;
using DevExpress.Utils;
using DevExpress.XtraBars;
using TelroVo.Toolbox.Saldenabgleich.Salden;
using DevExpress.Data.Access;

namespace TelroVo.Toolbox.Saldenabgleich
{
    public partial class FormMandantSearch : XtraForm
    {

        /// <summary>
        /// Rows bound to the grid; set only by the list constructor.
        /// </summary>
        private List<Mandanten> _Mandantenauswahl_Search;
        /// <summary>
        /// Results for the caller; they are written only on a successful pick, so after Abbrechen
        /// they keep their previous values (0 and null on a new form).
        /// </summary>
        public long Nummer_Mandant { get; set; }
        public string Bezeichnung_Mandant { get; set; }

        public FormMandantSearch()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Chains to this() so InitializeComponent creates the grid before it is bound. The list
        /// must not be null. With an empty list, only a message is shown: the grid gets no data
        /// source and no column setup, and the form is still returned.
        /// </summary>
        public FormMandantSearch(List<Mandanten> mandantenauswahl) : this()
        {
           _Mandantenauswahl_Search = mandantenauswahl;
          
            if (_Mandantenauswahl_Search.Count > 0)
            {
                gridControl_Mandanten_Search.DataSource = _Mandantenauswahl_Search;
                // Styles columns by their FieldName, so it runs after the binding.
                Init_gridControl_Mandanten_Search();
            }
            else
            {
                MessageBox.Show("Keine Mandanten gefunden", "Mandantenauswahl",
                MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }

        private void FormMandantSearch_FormClosing(object sender, FormClosingEventArgs e)
        {
            this.Close();
        }
        private void Init_gridControl_Mandanten_Search()
        {
            this.gridView_Mandanten_Search.Appearance.HeaderPanel.TextOptions.HAlignment = HorzAlignment.Center; // Header zentriert
            this.gridView_Mandanten_Search.OptionsView.ShowAutoFilterRow = true; // Filterzeile
            this.gridView_Mandanten_Search.OptionsView.ShowGroupPanel = false; // Gruppenzeile ausblenden

            // Every column is read-only with a minimum width of 40. Bezeichnung raises its minimum
            // to 200.
            foreach (GridColumn gridcol in this.gridView_Mandanten_Search.Columns)
            {
                gridcol.OptionsColumn.AllowEdit = false;
                gridcol.MinWidth = 40;

                if (gridcol.FieldName.Equals("Nummer"))
                {
                    gridcol.Caption = "Nummer";
                    gridcol.MinWidth = 40;
                    gridcol.AppearanceCell.TextOptions.HAlignment = HorzAlignment.Center;
                    // The auto filter row compares the displayed text rather than the numeric
                    // value.
                    gridcol.FilterMode = ColumnFilterMode.DisplayText;
                }
                else if (gridcol.FieldName.Equals("Bezeichnung"))
                {
                    gridcol.Caption = "Bezeichnung";
                    gridcol.MinWidth = 200;
                }
            }
        }

        private void gridView_Mandanten_Search_DoubleClick(object sender, EventArgs e)
        {
            DevExpress.Utils.DXMouseEventArgs ea = e as DXMouseEventArgs;
            DevExpress.XtraGrid.Views.Grid.ViewInfo.GridHitInfo info;
            Point pt = ea.Location;
            info = (sender as DevExpress.XtraGrid.Views.Grid.GridView).CalcHitInfo(pt);
            // Double-clicks outside a row, such as on a header or empty space, are ignored.
            if (info.InRow || info.InRowCell)
            {
                string colCaption = info.Column == null ? "N/A" : info.Column.GetCaption();

                // Same selection rule as Btn_Uebernehmen_Click. The int Nummer is widened to long.
                if (gridView_Mandanten_Search.GetFocusedRowCellValue("Nummer") != null)
                {
                    Nummer_Mandant = Convert.ToInt64(gridView_Mandanten_Search.GetFocusedRowCellValue("Nummer"));
                    Bezeichnung_Mandant = gridView_Mandanten_Search.GetFocusedRowCellValue("Bezeichnung").ToString();
                    this.Close();
                }
                else
                {
                    MessageBox.Show("Kein Mandant ausgewählt");
                }
            }
        }

        private void Btn_Uebernehmen_Click(object sender, EventArgs e)
        {
            // Null when no data row is focused, for example when the filter hides every row.
            if (gridView_Mandanten_Search.GetFocusedRowCellValue("Nummer") != null)
            {
                Nummer_Mandant = Convert.ToInt64(gridView_Mandanten_Search.GetFocusedRowCellValue("Nummer"));
                Bezeichnung_Mandant = gridView_Mandanten_Search.GetFocusedRowCellValue("Bezeichnung").ToString();
                this.Close();
            }
            else
            {
                MessageBox.Show("Kein Mandant ausgewählt");
            }
        }

        private void Btn_Abbrechen_Click(object sender, EventArgs e)
        {
            this.Close();
        }
    }

    /// <summary>
    /// Property names must match the "Nummer" and "Bezeichnung" strings used for column setup and
    /// value lookup.
    /// </summary>
    public class Mandanten
    {
        public int Nummer { get; set; }
        public string Bezeichnung { get; set;}
    }
}
