/*
 * Checks that the debtor, creditor and general-ledger account sheet loaders return null instead of
 * throwing when the chosen year range lies outside every fiscal year of client 1000.
 */
using System;
using TelroVo.DataCube.Parameter;
using TelroVo.DataCube.ZalvoVo;
using Xunit;

namespace CsTests.DataCubeLauf
{
    public partial class DataCubeLaufTests
    {
        [Fact]
        public void Kontenblaetter_ohne_Wirtschaftsjahr_enden_ohne_Fehler()
        {
            GallaNex gallaNex = Anmelden(out Faktoren faktoren);
            // client 1000 keeps no fiscal year in 2030
            faktoren.JahrVon = new DateTime(2030, 1, 1);
            faktoren.JahrBis = new DateTime(2030, 12, 31);

            // A null result, and no exception, is the expected outcome when no fiscal year is
            // found.
            Assert.Null(gallaNex.Get_Konten_Debitoren(faktoren));
            Assert.Null(gallaNex.Get_Konten_Kreditoren(faktoren));
            Assert.Null(gallaNex.Get_Konten_Sachkonten(faktoren));
        }
    }
}
