/*
 * Exercises two DataCube helpers without a full run. The first is the SQL sign-in form, driven
 * through its named text boxes against the server of the SqlServerStandIn class fixture. The
 * second is PowerBi, which collects .pbix files from a user folder and a standard folder. The
 * sign-in test checks that a wrong password leaves all three checks false and yields no
 * connection, and that the same form succeeds once the password is corrected. The file test builds
 * its folders under a unique temporary root and removes them afterwards.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using CsTests.SqlServer;
using TelroVo.DataCube.Parameter;
using Xunit;

namespace CsTests.DataCubeLauf
{
    /// <summary>The SQL Server sign-in dialog and the Power BI file lists of the DataCube.</summary>
    public class DataCubeAnmeldungTests : IClassFixture<SqlServerStandIn>
    {
        /// <summary>
        /// The fixture is not used directly. Asking for it makes xUnit create it once for the class
        /// and dispose it after the last test.
        /// </summary>
        public DataCubeAnmeldungTests(SqlServerStandIn standIn) { }

        [Fact]
        public void SqlLogin_scheitert_einmal_am_falschen_Passwort_und_meldet_dann_an()
        {
            // Host and port are joined with a comma, the SQL Server form for a TCP port; master
            // exists on every server.
            using (var form = new FormSqlLogin("127.0.0.1," + SqlServerStandIn.Port, "master"))
            {
                // Find searches all child controls and [0] takes the first match, so the test does
                // not depend on where the boxes sit in the layout. It throws if the name is
                // missing.
                form.Controls.Find("txtBenutzer", true)[0].Text = "toolbox";
                form.Controls.Find("txtPasswort", true)[0].Text = "falsch";
                Assert.False(form.TestConnection());
                Assert.False(form.IsSysAdmin());
                // With the wrong password, no connection is handed out.
                Assert.Null(form.GetVerifiedConnection());

                form.Controls.Find("txtPasswort", true)[0].Text = "toolbox";
                Assert.True(form.TestConnection());
                Assert.True(form.IsSysAdmin());
                using (SqlConnection verbindung = form.GetVerifiedConnection())
                {
                    Assert.NotNull(verbindung);
                    // Open would throw on a connection that is already open, so the connection
                    // must come back closed; the using block disposes it.
                    verbindung.Open();
                    Assert.Equal(ConnectionState.Open, verbindung.State);
                }
            }
        }

        [Fact]
        public void PowerBI_Dateien_aus_Benutzer_und_Standardordner()
        {
            // The GUID in N format, 32 hex digits without dashes, keeps repeated or parallel runs
            // apart.
            string wurzel = Path.Combine(Path.GetTempPath(), "PowerBI" + Guid.NewGuid().ToString("N"));
            string benutzer = Path.Combine(wurzel, "Benutzer");
            string standard = Path.Combine(wurzel, "Standard");
            Directory.CreateDirectory(Path.Combine(benutzer, "Vorlagen"));
            Directory.CreateDirectory(standard);
            File.WriteAllText(Path.Combine(benutzer, "Vorlagen", "Fibu.pbix"), "x");
            File.WriteAllText(Path.Combine(benutzer, "Notiz.txt"), "x");
            File.WriteAllText(Path.Combine(standard, "Lohn.pbix"), "x");
            try
            {
                // The .txt file and the sub-folder check two things: only .pbix files are
                // collected, and the user folder is searched below its top level. Path_Datei keeps
                // the full path.
                var powerBi = new PowerBi { Path_PathPowerBi_User = benutzer, Path_PathPowerBi_Standard = standard };
                powerBi.Get_PowerBI_Files_User();
                powerBi.Get_PowerBI_Files_Individual();
                // sub-folders count, other file types do not
                Assert.Equal(new[] { "Fibu.pbix" }, powerBi.ListPowerBiDateienUser.Select(p => p.Dateiname));
                Assert.Equal(Path.Combine(benutzer, "Vorlagen", "Fibu.pbix"), powerBi.ListPowerBiDateienUser[0].Path_Datei);
                Assert.Equal(new[] { "Lohn.pbix" }, powerBi.ListPowerBiDateienIndividual.Select(p => p.Dateiname));

                // the standard folder is the user's folder (in other case): listed only once
                var gleich = new PowerBi { Path_PathPowerBi_User = benutzer, Path_PathPowerBi_Standard = benutzer.ToUpperInvariant() };
                // On a case-insensitive file system this is the existing user folder and nothing
                // changes; elsewhere it is a new empty folder.
                Directory.CreateDirectory(benutzer.ToUpperInvariant());
                gleich.Get_PowerBI_Files_Individual();
                // No entries are expected, because the standard folder counts as the user's folder
                // despite the different case.
                Assert.Empty(gleich.ListPowerBiDateienIndividual);
            }
            finally
            {
                Directory.Delete(wurzel, true);
                // Only a case-sensitive file system still has the upper-case root after the
                // previous delete.
                if (Directory.Exists(wurzel.ToUpperInvariant())) Directory.Delete(wurzel.ToUpperInvariant(), true);
            }
        }
    }
}
