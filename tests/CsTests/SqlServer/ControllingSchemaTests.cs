/*
 * Builds the controlling tables from ControllingSchemaDefinition in a test database and checks
 * that ControllingSchemaValidator accepts them. It then alters one column and checks that the
 * validator reports the change.
 */
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo.Controlling;
using Xunit;

namespace CsTests.SqlServer
{
    /// <summary>
    /// The controlling export's preflight check reads the cube's schema back through SQL Server's
    /// catalog (sys.columns, sys.types, sys.indexes, sys.partitions, OBJECT_ID, TOP (1)), which the
    /// stand-in answers from PostgreSQL's catalog.
    /// </summary>
    public class ControllingSchemaTests : IClassFixture<SqlServerStandIn>
    {
        private const string Db = "ControllingSchemaTest";

        public ControllingSchemaTests(SqlServerStandIn standIn)
        {
            SqlServerStandIn.Execute("", "IF DB_ID('" + Db + "') IS NULL CREATE DATABASE [" + Db + "]");
        }

        /// <summary>
        /// Every connection setting is passed Base64-encoded through Profile.Base64Encode, and a
        /// fresh Faktoren is built for each validator call.
        /// </summary>
        private static Faktoren Faktoren() => new Faktoren
        {
            SqlServer = Profile.Base64Encode("127.0.0.1," + SqlServerStandIn.Port), SqlDbo = Profile.Base64Encode(Db),
            SqlUser = Profile.Base64Encode("toolbox"), SqlPassword = Profile.Base64Encode("toolbox")
        };

        [Fact]
        public void Schema_built_from_the_definition_is_current_and_a_changed_column_is_found()
        {
            foreach (string anweisung in ControllingSchemaDefinition.BuildCreateStatements())
                SqlServerStandIn.Execute(Db, anweisung);

            // A false result with a null message means no difference was found between the
            // database and the definition.
            Assert.False(ControllingSchemaValidator.TryFindeSchemaProblem(Faktoren(), out string meldung));
            Assert.Null(meldung);

            // Changing one column away from its defined form must be reported, with a message
            // naming the controlling tables.
            SqlServerStandIn.Execute(Db, "ALTER TABLE dbo.[ControllingKostkreise] ALTER COLUMN [Bezeichnung] VARCHAR(100) NOT NULL");
            Assert.True(ControllingSchemaValidator.TryFindeSchemaProblem(Faktoren(), out meldung));
            Assert.Contains("Controlling-Tabellen", meldung);
        }
    }
}
