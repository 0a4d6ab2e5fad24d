/*
 * Checks that health insurance records whose GueltigBis holds a fractional day number, once as a
 * number and once as text with a decimal comma, are stored by Get_Lohn_KrankenKassen with 31 Dec
 * 2024 as their valid-to date. The records are added to the static per-client list
 * Lohn.KrankenkassenJeMandant for client 1000, the loader runs, and the rows are read back from
 * LohnKrankenkassen. The finally block takes both records out of the shared list and deletes their
 * rows, so other tests in the partial class see the list and the table unchanged.
 */
using System;
using Addison.Connect.ALohn;
using CsTests.SqlServer;
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo;
using Xunit;

namespace CsTests.DataCubeLauf
{
    public partial class DataCubeLaufTests
    {
        [Fact]
        public void Lohn_Krankenkasse_mit_gebrochener_Datumszahl_gilt_bis_zum_richtigen_Tag()
        {
            GallaNex gallaNex = Anmelden(out Faktoren faktoren);
            new Lohn().AttachMandantenNr(1000);
            // the host's OLE date number for noon of 31 Dec 2024, as a number and as German text
            IKrankenkasse zahl = new IKrankenkasse();
            // The two operating numbers differ only in the last digit, so ORDER BY Betriebsnummer
            // returns the number case first and the text case second.
            zahl.Felder["Betriebsnummer"] = "07654321";
            zahl.Felder["GueltigBis"] = 45657.5;
            IKrankenkasse text = new IKrankenkasse();
            text.Felder["Betriebsnummer"] = "07654322";
            // Same value as the number case, but written with a comma as the decimal separator, so
            // the loader has to parse it as text.
            text.Felder["GueltigBis"] = "45657,5";
            Lohn.KrankenkassenJeMandant[1000].AddRange(new[] { zahl, text });
            try
            {
                gallaNex.Get_Lohn_KrankenKassen(faktoren);

                var kassen = Zeilen("SELECT Betriebsnummer, GueltigBis FROM LohnKrankenkassen WHERE Betriebsnummer IN ('07654321', '07654322') ORDER BY Betriebsnummer");
                Assert.Equal(2, kassen.Count);
                // The expected value is midnight of 31 Dec, so the half-day fraction must be
                // dropped and not rounded up to 1 Jan 2025. Convert.ToDateTime accepts whatever
                // type the reader returns for the column.
                Assert.Equal(new object[] { "07654321", new DateTime(2024, 12, 31) }, new object[] { kassen[0][0], Convert.ToDateTime(kassen[0][1]) });
                Assert.Equal(new object[] { "07654322", new DateTime(2024, 12, 31) }, new object[] { kassen[1][0], Convert.ToDateTime(kassen[1][1]) });
            }
            finally
            {
                // Remove works by reference on the shared static list, so only the two records
                // this test added are taken out.
                Lohn.KrankenkassenJeMandant[1000].Remove(zahl);
                Lohn.KrankenkassenJeMandant[1000].Remove(text);
                // Runs even when an assertion fails, so a failed run leaves no rows with these
                // operating numbers for the next run.
                SqlServerStandIn.Execute(DataCubeLaufFixture.Db, "DELETE FROM LohnKrankenkassen WHERE Betriebsnummer IN ('07654321', '07654322')");
            }
        }
    }
}
