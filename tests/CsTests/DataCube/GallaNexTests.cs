/*
 * Tests the host login in GallaNex against the JSON test data named by an environment variable.
 * Anmeldung sets that variable and encodes user and password into Faktoren. DatenbankVerbinden
 * then has to fill the client lists and OrgId and leave every licence flag off.
 * WirtschaftsJahreMandant reads the business years of the client set in MandantNummer. With a
 * wrong password the client list stays empty and OrgId equals string.Empty.
 */
using System;
using System.IO;
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo;
using Xunit;

namespace CsTests.DataCube
{
    public class GallaNexTests
    {
        private static Faktoren Anmeldung(string benutzer, string passwort)
        {
            Environment.SetEnvironmentVariable("ADDISON_DATEN", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestData", "DataCube", "AddisonDaten.json"));
            return new Faktoren { AddisonUser = Profile.Base64Encode(benutzer), AddisonPassword = Profile.Base64Encode(passwort) };
        }

        [Fact]
        public void Anmeldung_liest_die_Mandanten_und_die_Lizenz_bleibt_aus()
        {
            Faktoren faktoren = Anmeldung("admin", "geheim");
            GallaNex gallaNex = new GallaNex();
            gallaNex.DatenbankVerbinden(faktoren);

            // numbers beyond seven digits are skipped; only IsAktiv 1 counts as active
            Assert.Equal(new[] { 1000, 1001 }, gallaNex.List_Mandanten_Alle);
            Assert.Equal(new[] { 1000 }, gallaNex.List_Mandanten_Aktive);
            // Each selection entry joins five client fields with " ; ".
            Assert.Equal("1000 ; Muster ; Muster GmbH ; Filiale ; 1", gallaNex.List_Mandanten_Auswahl[0]);
            Assert.False(string.IsNullOrEmpty(faktoren.OrgId));
            // the host licenses nothing: the licensed features stay off
            Assert.False(Statics.Datacube_Lizenz_Fibu);
            Assert.False(Statics.Datacube_Lizenz_Lohn);
            Assert.False(Statics.Datacube_Lizenz_Controlling);
            Assert.False(Statics.Datacube_Lizenz_Kanzlei);

            faktoren.MandantNummer = 1000;
            // MandantNummer is set before the call that reads the business years; the single year
            // found ends 2024-12-31, and DatenbankTrennen then closes the session.
            gallaNex.WirtschaftsJahreMandant(faktoren);
            Assert.Single(gallaNex.Liste_Wirtschaftsjahre);
            Assert.Equal(new DateTime(2024, 12, 31), gallaNex.Liste_Wirtschaftsjahre[0].m_Ende);
            gallaNex.DatenbankTrennen();
        }

        [Fact]
        public void Falsches_Kennwort_oeffnet_keine_Sitzung()
        {
            Faktoren faktoren = Anmeldung("admin", "falsch");
            GallaNex gallaNex = new GallaNex();
            gallaNex.DatenbankVerbinden(faktoren);
            Assert.Empty(gallaNex.List_Mandanten_Alle);
            Assert.Equal(string.Empty, gallaNex.OrgId);
        }
    }
}
