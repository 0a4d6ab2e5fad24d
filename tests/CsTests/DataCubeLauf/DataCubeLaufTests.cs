using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Text.Json;
using CsTests.SqlServer;
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo;
using Xunit;

namespace CsTests.DataCubeLauf
{
    /// <summary>
    /// A new cube, created and upgraded by the DataCube start (TelroVo.DataCube.JobServer), in a
    /// database of the SQL Server stand-in; the host data come from the ADDISON stand-in.
    /// </summary>
    public sealed class DataCubeLaufFixture : IDisposable
    {
        internal const string Db = "DataCubeLauf";
        private readonly SqlServerStandIn _standIn = new SqlServerStandIn();

        public DataCubeLaufFixture()
        {
            SqlServerStandIn.Execute("", "IF DB_ID('" + Db + "') IS NOT NULL DROP DATABASE [" + Db + "]");
            SqlServerStandIn.Execute("", "CREATE DATABASE [" + Db + "]");
            Environment.SetEnvironmentVariable("ADDISON_DATEN", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "DataCubeLauf", "AddisonDaten.json"));
            // the start: profile, sign-in, schema, loads of the checked parts
            Assert.Equal(0, TelroVo.DataCube.JobServer.Program.Main(new[] { ProfilSchreiben(new Faktoren { Chk_Auto_Mandant = true }) }));
        }

        /// <summary>Writes the master file and a profile with protected credentials; returns its path.</summary>
        internal static string ProfilSchreiben(Faktoren faktoren)
        {
            string ordner = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DORRINEX", "DorrinexDataCube");
            Directory.CreateDirectory(ordner);
            faktoren.AddisonUser = Profile.Base64Encode("ADMIN");
            faktoren.AddisonPassword = Profile.Base64Encode("geheim");
            faktoren.SqlServer = Profile.Base64Encode("127.0.0.1," + SqlServerStandIn.Port);
            faktoren.SqlDbo = Profile.Base64Encode(Db);
            faktoren.SqlUser = Profile.Base64Encode("sa");
            faktoren.SqlPassword = Profile.Base64Encode("standin");
            File.WriteAllText(Path.Combine(ordner, "DorrinexDataCube.json"), "{\"Master\":\"lauf.json\"}");
            string profil = Path.Combine(ordner, "lauf.json");
            File.WriteAllText(profil, JsonSerializer.Serialize(faktoren));
            return profil;
        }

        internal static List<object[]> Zeilen(string sql)
        {
            var zeilen = new List<object[]>();
            using (var cn = new SqlConnection(SqlServerStandIn.ConnectionString(Db)))
            {
                cn.Open();
                using (var cmd = new SqlCommand(sql, cn))
                using (var r = cmd.ExecuteReader())
                {
                    while (r.Read()) { var z = new object[r.FieldCount]; r.GetValues(z); zeilen.Add(z); }
                }
            }
            return zeilen;
        }

        public void Dispose() => _standIn.Dispose();
    }

    public class DataCubeLaufTests : IClassFixture<DataCubeLaufFixture>
    {
        [Fact]
        public void Start_laedt_Mandantenstamm_und_Wirtschaftsjahre()
        {
            var mandanten = DataCubeLaufFixture.Zeilen("SELECT Mandant, Name1, KURZBEZ, Ort, Steuernummer, FinanzamtNr FROM StammMandant ORDER BY Mandant");
            Assert.Equal(2, mandanten.Count);
            Assert.Equal(1000L, Convert.ToInt64(mandanten[0][0]));
            Assert.Equal("Muster GmbH", Convert.ToString(mandanten[0][1]).Trim());
            Assert.Equal("Berlin", mandanten[0][3]);
            var jahre = DataCubeLaufFixture.Zeilen("SELECT Mandant, WirtschaftsjahrAnfang, WirtschaftsjahrEnde FROM Wirtschaftsjahre ORDER BY WirtschaftsjahrAnfang");
            Assert.Equal(2, jahre.Count);
            Assert.Equal(new DateTime(2024, 12, 31), Convert.ToDateTime(jahre[1][2]));
        }
    }
}
