using System;

namespace TelroVo.DataCube.Ausgabe
{
    public class Factory_Ausgabe
    {
        public static MsSqlServer GetAusgabe(string format)
        {
            // Matches "mssql" in any letter case. A null format throws here.
            if (format.ToLower() == "mssql")
            {
                return new MsSqlServer();
            }

            // Any other format gives null.
            return null;
        }
    }
}
