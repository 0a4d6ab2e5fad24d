/*
 * A login dialog that takes SQL Server credentials for a server and database given by the caller,
 * and unlocks its OK button only after a test has both opened a connection and confirmed sysadmin
 * rights. The two-argument constructor disables OK and sets Enter to run the test. A successful
 * test enables OK and moves Enter to it. A failed test clears the password and locks OK again.
 * After the dialog closes, the caller can use GetVerifiedConnection, which runs both checks again
 * on the current text.
 */
using System;
using System.Data;
using System.Windows.Forms;
using System.Data.SqlClient;

namespace TelroVo.DataCube.Parameter
{
    public partial class FormSqlLogin : Form
    {
        /// <summary>
        /// Server and database are set only by the two-argument constructor; with the parameterless
        /// one they stay null and the read-only boxes stay empty.
        /// </summary>
        private string _server { get; set; }
        /// <summary>
        /// Login and password are read from the text boxes on every access, so each check uses
        /// whatever is typed at that moment.
        /// </summary>
        private string _user { get { return txtBenutzer.Text; } }
        private string _password { get { return txtPasswort.Text; } }
        private string _database { get; set; }

        /// <summary>
        /// This path keeps the OK button in its designer state, which is enabled, so no test is
        /// needed before confirming.
        /// </summary>
        public FormSqlLogin()
        {
            InitializeComponent();
        }

        public FormSqlLogin(string server
                          , string database)
        {
            InitializeComponent();

            _server = server;
            _database = database;

            // Bei Form Load Übergabe der Connection-Values
            Btn_Ok.Enabled = false;

            txtServer.Text = _server;

            txtDatenbank.Text = _database;

            // Enter triggers the connection test rather than confirming the dialog.
            AcceptButton = Btn_ConnectionTest;
        }

        /// <summary>
        /// Opens and disposes a SQL-authentication connection. Any exception, such as wrong
        /// credentials or an unreachable server, yields false instead of propagating.
        /// </summary>
        public bool TestConnection()
        {
            try
            {
                using (SqlConnection ThisConn = new SqlConnection(new SqlConnectionStringBuilder
                {
                    DataSource = _server,
                    InitialCatalog = _database,
                    UserID = _user,
                    Password = _password,
                    IntegratedSecurity = false
                }.ConnectionString))
                {
                    ThisConn.Open();
                    return true;
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Only a helper result that converts to the integer 1 counts as sysadmin; a conversion
        /// failure or any other exception gives false.
        /// </summary>
        public bool IsSysAdmin()
        {
            try
            {
                return Convert.ToInt32(Sql_Helper.IsSysAdmin(_server
                                                           , _database
                                                           , _user
                                                           , _password)) == 1 ? true : false;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Returns a new connection that has not been opened, which the caller owns and must
        /// dispose. It returns null when either check fails against the current text box values.
        /// </summary>
        public SqlConnection GetVerifiedConnection()
        {
            if (TestConnection() && IsSysAdmin())
            {
                SqlConnection connection = new SqlConnection(
                    new SqlConnectionStringBuilder
                    {
                        DataSource = _server,
                        InitialCatalog = _database,
                        UserID = _user,
                        Password = _password,
                        IntegratedSecurity = false
                    }.ConnectionString);
                return connection;
            }
            return null;
        }

        #region Buttons
        private void Btn_Ok_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.OK;
            Close();
        }

        /// <summary>
        /// Only an empty login is rejected here; a whitespace-only login still goes to the server.
        /// </summary>
        private void Btn_ConnectionTest_Click(object sender, EventArgs e)
        {
            if (!string.IsNullOrEmpty(txtBenutzer.Text))
            {
                // The && short-circuits, so the sysadmin query is skipped when the connection
                // cannot be opened.
                if (TestConnection() && IsSysAdmin())
                {
                    MessageBox.Show(string.Concat("Verbindungstest zur Datenbank "
                                                , _database
                                                , " und einem Benutzer mit der Rolle sysadmin erfolgreich.")
                                            + string.Concat("\r\n\r\n"
                                                , "Server: ", _server)
                                            + string.Concat("\r\n\r\n"
                                                , "Database: ", _database)
                                            + string.Concat("\r\n\r\n"
                                                , "Login: ", _user), "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Asterisk);

                    // Öffne Button Ok, nach erfolgreicher Überprüfung
                    Btn_Ok.Enabled = true;

                    // Once verified, Enter confirms the dialog.
                    AcceptButton = Btn_Ok;
                }
                else
                {
                    MessageBox.Show("Keine erfolgreiche Verbindung zu einem Benutzer mit der Rolle sysadmin.", "Hinweis", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    // Clears the password and selects the whole login text so the user can retype
                    // both. OK is locked again even if an earlier test had passed.
                    txtPasswort.Text = string.Empty;
                    txtBenutzer.Select();
                    txtBenutzer.SelectAll();
                    Btn_Ok.Enabled = false;
                    AcceptButton = Btn_ConnectionTest;
                    Application.DoEvents();
                }
            }
            else
            {
                MessageBox.Show("Bitte geben Sie einen Login-Namen ein.");
            }
        }

        private void Btn_Cancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }
        #endregion
    }
}
