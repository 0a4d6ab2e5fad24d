namespace TelroVo.Toolbox.Saldenabgleich
{
    partial class FormMandantSearch
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.gridControl_Mandanten_Search = new DevExpress.XtraGrid.GridControl();
            this.gridView_Mandanten_Search = new DevExpress.XtraGrid.Views.Grid.GridView();
            this.Btn_Uebernehmen = new DevExpress.XtraEditors.SimpleButton();
            this.Btn_Abbrechen = new DevExpress.XtraEditors.SimpleButton();
            ((System.ComponentModel.ISupportInitialize)(this.gridControl_Mandanten_Search)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView_Mandanten_Search)).BeginInit();
            this.SuspendLayout();
            // 
            // gridControl_Mandanten_Search
            // 
            this.gridControl_Mandanten_Search.Location = new System.Drawing.Point(12, 12);
            this.gridControl_Mandanten_Search.MainView = this.gridView_Mandanten_Search;
            this.gridControl_Mandanten_Search.Name = "gridControl_Mandanten_Search";
            this.gridControl_Mandanten_Search.Size = new System.Drawing.Size(411, 369);
            this.gridControl_Mandanten_Search.TabIndex = 0;
            this.gridControl_Mandanten_Search.ViewCollection.AddRange(new DevExpress.XtraGrid.Views.Base.BaseView[] {
            this.gridView_Mandanten_Search});
            // 
            // gridView_Mandanten_Search
            // 
            this.gridView_Mandanten_Search.GridControl = this.gridControl_Mandanten_Search;
            this.gridView_Mandanten_Search.Name = "gridView_Mandanten_Search";
            this.gridView_Mandanten_Search.DoubleClick += new System.EventHandler(this.gridView_Mandanten_Search_DoubleClick);
            // 
            // Btn_Uebernehmen
            // 
            this.Btn_Uebernehmen.Location = new System.Drawing.Point(429, 12);
            this.Btn_Uebernehmen.Name = "Btn_Uebernehmen";
            this.Btn_Uebernehmen.Size = new System.Drawing.Size(75, 23);
            this.Btn_Uebernehmen.TabIndex = 1;
            this.Btn_Uebernehmen.Text = "Übernehmen";
            this.Btn_Uebernehmen.Click += new System.EventHandler(this.Btn_Uebernehmen_Click);
            // 
            // Btn_Abbrechen
            // 
            this.Btn_Abbrechen.Location = new System.Drawing.Point(429, 54);
            this.Btn_Abbrechen.Name = "Btn_Abbrechen";
            this.Btn_Abbrechen.Size = new System.Drawing.Size(75, 23);
            this.Btn_Abbrechen.TabIndex = 2;
            this.Btn_Abbrechen.Text = "Abbrechen";
            this.Btn_Abbrechen.Click += new System.EventHandler(this.Btn_Abbrechen_Click);
            // 
            // FormMandantSearch
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(517, 392);
            this.Controls.Add(this.Btn_Abbrechen);
            this.Controls.Add(this.Btn_Uebernehmen);
            this.Controls.Add(this.gridControl_Mandanten_Search);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.IconOptions.ShowIcon = false;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormMandantSearch";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Mandantenauswahl";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.FormMandantSearch_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.gridControl_Mandanten_Search)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.gridView_Mandanten_Search)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private DevExpress.XtraGrid.GridControl gridControl_Mandanten_Search;
        private DevExpress.XtraGrid.Views.Grid.GridView gridView_Mandanten_Search;
        private DevExpress.XtraEditors.SimpleButton Btn_Uebernehmen;
        private DevExpress.XtraEditors.SimpleButton Btn_Abbrechen;
    }
}
