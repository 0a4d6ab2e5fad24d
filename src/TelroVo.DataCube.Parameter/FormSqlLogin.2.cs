/*
 * Modal dialog that takes an SQL login and password for a server and database fixed by the caller
 * and checks them before confirmation is allowed. The connection test opens a connection with SQL
 * authentication and then asks Sql_Helper whether the login holds sysadmin. Only when both pass
 * does Übernehmen become enabled and the target of Enter. The caller reads DialogResult and then
 * GetVerifiedConnection, which repeats both checks against the text boxes as they are at that
 * moment.
 */
using System;
using System.ComponentModel;
using System.Data;
using System.Data.SqlClient;
using System.Drawing;
using System.Windows.Forms;

namespace TelroVo.DataCube.Parameter {
    public class FormSqlLogin : Form {
        private IContainer components;
        private GroupBox Grp_Zugang_SqlServer;
        private Label label10;
        private TextBox txtDatenbank;
        private TextBox txtServer;
        private Label label7;
        private TextBox txtPasswort;
        private Label label6;
        private Label label5;
        private TextBox txtBenutzer;
        private Button Btn_Ok;
        private Button Btn_Cancel;
        private Button Btn_ConnectionTest;

        /// <summary>
        /// _server and _database are set only by the two-argument constructor; the parameterless
        /// one leaves them null.
        /// </summary>
        private string _server { get; set; }

        /// <summary>
        /// Login and password are read from the text boxes on every access, so each check uses the
        /// current input; server and database stay as passed to the constructor.
        /// </summary>
        private string _user {
            get { return txtBenutzer.Text; }
        }

        private string _password {
            get { return txtPasswort.Text; }
        }
        private string _database { get; set; }

        /// <summary>
        /// Leaves server, database and their two disabled text boxes empty, and Btn_Ok stays
        /// enabled as the designer builds it.
        /// </summary>
        public FormSqlLogin() {
            InitializeComponent();
        }

        public FormSqlLogin(string server, string database) {
            InitializeComponent();
            this._server = server;
            this._database = database;
            // OK stays disabled until the connection test and the sysadmin check both pass.
            Btn_Ok.Enabled = false;
            txtServer.Text = _server;
            txtDatenbank.Text = _database;
            // Enter starts the connection test until a test succeeds; then Enter switches to
            // accepting the dialog.
            AcceptButton = Btn_ConnectionTest;
        }

        /// <summary>
        /// Methode zur Verbindungsprüfung
        /// </summary>
        /// <returns>True wenn Verbindung möglich</returns>
        public bool TestConnection() {
            try {
                // IntegratedSecurity false makes the connection use the typed SQL login and
                // password rather than the Windows account. The using block closes the connection
                // as soon as Open succeeds, and the untyped catch turns any failure, such as a bad
                // password, an unknown server or a timeout, into false.
                var bld = new SqlConnectionStringBuilder();
                bld.DataSource = _server;
                bld.InitialCatalog = _database;
                bld.UserID = _user;
                bld.Password = _password;
                bld.IntegratedSecurity = false;

                using (var conn = new SqlConnection(bld.ConnectionString)) {
                    conn.Open();
                    return true;
                }
            } catch {
                return false;
            }

        }

        /// <summary>
        /// Prüft, ob der angegebene Login Admin Rechte in der DB hat
        /// </summary>
        public bool IsSysAdmin() {
            try {
                var returnValue = Sql_Helper.IsSysAdmin(_server, _database, _user, _password);
                // Only a value that converts to 1 counts as sysadmin; null converts to 0, and any
                // exception also gives false.
                return (Convert.ToInt32(returnValue) == 1);
            } catch {
                return false;
            }
        }

        /// <summary>
        /// Runs both checks again with the current input, because login or password may have
        /// changed since the test. Returns an unopened connection, or null if a check fails.
        /// </summary>
        public SqlConnection GetVerifiedConnection() {
            // && skips the sysadmin check when the connection cannot be opened.
            if (TestConnection() && IsSysAdmin()) {
                // Built the same way as in TestConnection, so the returned connection targets
                // exactly what was checked; the caller owns it and must open and dispose it.
                var bld = new SqlConnectionStringBuilder();
                bld.DataSource = _server;
                bld.InitialCatalog = _database;
                bld.UserID = _user;
                bld.Password = _password;
                bld.IntegratedSecurity = false;

                return new SqlConnection(bld.ConnectionString);
            }
            return null;
        }


        /// <summary>
        /// Reachable only while Btn_Ok is enabled, which the connection test controls; ShowDialog
        /// then returns OK to the caller.
        /// </summary>
        private void Btn_Ok_Click(object sender, EventArgs e) {
            this.DialogResult = DialogResult.OK;
            this.Close();
        }

        /// <summary>
        /// An empty login only shows a prompt and changes nothing else, so an earlier success
        /// leaves OK enabled.
        /// </summary>
        private void Btn_ConnectionTest_Click(object sender, EventArgs e) {
            // Es wurde ein SQL Login Name eingegeben
            if (!string.IsNullOrEmpty(txtBenutzer.Text)) {
                // Verbindung und Berechtigung prüfen
                if (TestConnection() && IsSysAdmin()) {
                    // The success message shows server, database and login but never the password.
                    MessageBox.Show("Verbindungstest zur Datenbank " + _database +
                        " und einem Benutzer mit der Rolle sysadmin erfolgreich.\r\n\r\n" +
                        "Server: " + _server + "\r\n\r\n" +
                        "Database: " + _database + "\r\n\r\n" +
                        "Login: " + _user,
                        "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Information);

                    Btn_Ok.Enabled = true;
                    AcceptButton = Btn_Ok;
                } else {
                    MessageBox.Show("Keine erfolgreiche Verbindung zu einem Benutzer mit der Rolle sysadmin.", "Hinweis",
                        MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    // A failed test clears the password, selects the login for re-entry and
                    // disables OK again.
                    txtPasswort.Text = string.Empty;
                    txtBenutzer.Select();
                    txtBenutzer.SelectAll();
                    Btn_Ok.Enabled = false;
                    AcceptButton = Btn_ConnectionTest;
                    // Processes pending window messages before the handler returns.
                    Application.DoEvents();
                }
            } else {
                MessageBox.Show("Bitte geben Sie einen Login-Namen ein.");
            }
        }

        /// <summary>
        /// Sets DialogResult.Cancel, which ShowDialog returns to the caller.
        /// </summary>
        private void Btn_Cancel_Click(object sender, EventArgs e) {
            this.DialogResult = DialogResult.Cancel;
            this.Close();
        }

        /// <summary>
        /// components is never assigned in InitializeComponent, so it stays null and only the base
        /// disposal runs.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (disposing && components != null) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// The server and database boxes are disabled, so only login and password take input. The
        /// password box masks its text, the tab order starts at the login, and both button images
        /// come from the form's resources by name.
        /// </summary>
        private void InitializeComponent() {
            var resources = new ComponentResourceManager(typeof(FormSqlLogin));
            this.Grp_Zugang_SqlServer = new GroupBox();
            this.label10 = new Label();
            this.txtDatenbank = new TextBox();
            this.txtServer = new TextBox();
            this.label7 = new Label();
            this.txtPasswort = new TextBox();
            this.label6 = new Label();
            this.label5 = new Label();
            this.txtBenutzer = new TextBox();
            this.Btn_Ok = new Button();
            this.Btn_Cancel = new Button();
            this.Btn_ConnectionTest = new Button();
            this.Grp_Zugang_SqlServer.SuspendLayout();
            this.SuspendLayout();
            // 
            // Grp_Zugang_SqlServer
            // 
            this.Grp_Zugang_SqlServer.Controls.Add(this.label10);
            this.Grp_Zugang_SqlServer.Controls.Add(this.txtDatenbank);
            this.Grp_Zugang_SqlServer.Controls.Add(this.txtServer);
            this.Grp_Zugang_SqlServer.Controls.Add(this.label7);
            this.Grp_Zugang_SqlServer.Controls.Add(this.txtPasswort);
            this.Grp_Zugang_SqlServer.Controls.Add(this.label6);
            this.Grp_Zugang_SqlServer.Controls.Add(this.label5);
            this.Grp_Zugang_SqlServer.Controls.Add(this.txtBenutzer);
            this.Grp_Zugang_SqlServer.Location = new Point(12, 12);
            this.Grp_Zugang_SqlServer.Name = "Grp_Zugang_SqlServer";
            this.Grp_Zugang_SqlServer.Size = new Size(345, 153);
            this.Grp_Zugang_SqlServer.TabIndex = 2;
            this.Grp_Zugang_SqlServer.TabStop = false;
            // 
            // label10
            // 
            this.label10.AutoSize = true;
            this.label10.Location = new Point(17, 120);
            this.label10.Name = "label10";
            this.label10.Size = new Size(84, 13);
            this.label10.TabIndex = 18;
            this.label10.Text = "SQL-Datenbank";
            // 
            // txtDatenbank
            // 
            this.txtDatenbank.Enabled = false;
            this.txtDatenbank.Location = new Point(106, 117);
            this.txtDatenbank.Name = "txtDatenbank";
            this.txtDatenbank.Size = new Size(230, 20);
            this.txtDatenbank.TabIndex = 3;
            // 
            // txtServer
            // 
            this.txtServer.Enabled = false;
            this.txtServer.Location = new Point(106, 86);
            this.txtServer.Name = "txtServer";
            this.txtServer.Size = new Size(230, 20);
            this.txtServer.TabIndex = 2;
            // 
            // label7
            // 
            this.label7.AutoSize = true;
            this.label7.Location = new Point(17, 89);
            this.label7.Name = "label7";
            this.label7.Size = new Size(62, 13);
            this.label7.TabIndex = 16;
            this.label7.Text = "SQL-Server";
            // 
            // txtPasswort
            // 
            this.txtPasswort.Location = new Point(106, 52);
            this.txtPasswort.Name = "txtPasswort";
            this.txtPasswort.Size = new Size(230, 20);
            this.txtPasswort.TabIndex = 1;
            this.txtPasswort.UseSystemPasswordChar = true;
            // 
            // label6
            // 
            this.label6.AutoSize = true;
            this.label6.Location = new Point(17, 24);
            this.label6.Name = "label6";
            this.label6.Size = new Size(33, 13);
            this.label6.TabIndex = 12;
            this.label6.Text = "Login";
            // 
            // label5
            // 
            this.label5.AutoSize = true;
            this.label5.Location = new Point(17, 55);
            this.label5.Name = "label5";
            this.label5.Size = new Size(50, 13);
            this.label5.TabIndex = 14;
            this.label5.Text = "Passwort";
            // 
            // txtBenutzer
            // 
            this.txtBenutzer.Location = new Point(106, 21);
            this.txtBenutzer.Name = "txtBenutzer";
            this.txtBenutzer.Size = new Size(230, 20);
            this.txtBenutzer.TabIndex = 0;
            // 
            // Btn_Ok
            // 
            this.Btn_Ok.Image = (Image)resources.GetObject("Btn_Ok.Image");
            this.Btn_Ok.Location = new Point(253, 171);
            this.Btn_Ok.Name = "Btn_Ok";
            this.Btn_Ok.Size = new Size(104, 23);
            this.Btn_Ok.TabIndex = 8;
            this.Btn_Ok.Text = "Übernehmen";
            this.Btn_Ok.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.Btn_Ok.UseVisualStyleBackColor = true;
            this.Btn_Ok.Click += new EventHandler(this.Btn_Ok_Click);
            // 
            // Btn_Cancel
            // 
            this.Btn_Cancel.Location = new Point(43, 171);
            this.Btn_Cancel.Name = "Btn_Cancel";
            this.Btn_Cancel.Size = new Size(75, 23);
            this.Btn_Cancel.TabIndex = 9;
            this.Btn_Cancel.Text = "Abbruch";
            this.Btn_Cancel.UseVisualStyleBackColor = true;
            this.Btn_Cancel.Click += new EventHandler(this.Btn_Cancel_Click);
            // 
            // Btn_ConnectionTest
            // 
            this.Btn_ConnectionTest.Image = (Image)resources.GetObject("Btn_ConnectionTest.Image");
            this.Btn_ConnectionTest.Location = new Point(124, 171);
            this.Btn_ConnectionTest.Name = "Btn_ConnectionTest";
            this.Btn_ConnectionTest.Size = new Size(123, 23);
            this.Btn_ConnectionTest.TabIndex = 7;
            this.Btn_ConnectionTest.Text = "Verbindung testen";
            this.Btn_ConnectionTest.TextImageRelation = TextImageRelation.ImageBeforeText;
            this.Btn_ConnectionTest.UseVisualStyleBackColor = true;
            this.Btn_ConnectionTest.Click += new EventHandler(this.Btn_ConnectionTest_Click);
            // 
            // FormSqlLogin
            // 
            this.AutoScaleDimensions = new SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(367, 205);
            this.Controls.Add(this.Btn_Ok);
            this.Controls.Add(this.Btn_Cancel);
            this.Controls.Add(this.Btn_ConnectionTest);
            this.Controls.Add(this.Grp_Zugang_SqlServer);
            this.FormBorderStyle = FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "FormSqlLogin";
            this.ShowIcon = false;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Login";
            this.Grp_Zugang_SqlServer.ResumeLayout(false);
            this.Grp_Zugang_SqlServer.PerformLayout();
            this.ResumeLayout(false);
        }
    }
}
