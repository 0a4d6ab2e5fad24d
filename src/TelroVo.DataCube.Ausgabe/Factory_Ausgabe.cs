/*
 * Maps a format name, compared case-insensitively, to a writer: "mssql" returns a new BulkInsert,
 * and any other name returns null.
 */
using System;

namespace TelroVo.DataCube.Ausgabe
{
    public class Factory_Ausgabe
    {
        public static BulkInsert GetAusgabe(string format)
        {
            if (format.ToLower() == "mssql")
            {
                return new BulkInsert();
            }

            return null;
        }
    }
}
