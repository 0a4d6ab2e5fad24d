/*
 * Holds one database's descriptive values as settable properties, plus a static list for keeping a
 * shared collection of these records; no logic runs here.
 */
using System;
using System.Collections.Generic;

namespace TelroVo.DataCube.Parameter
{
    public class SqlDatabases
    {
        public string Name { get; set; }
        public int Id { get; set; }
        public DateTime Created { get; set; }

        public bool Dbo_Update_2025_7 { get; set; }
        public bool Dbo_Update_2025_8 { get; set; }
        public bool Dbo_Update_2025_HV2 { get; set; }
        public bool Dbo_Update_2025_1_LohnKrankenkassen { get; set; }
        public bool Dbo_Update_2025_1_Lohnstatus { get; set; }
        public bool Dbo_TaxElster_Exists { get; set; }
        public bool Dbo_Update_2026_Controlling { get; set; }
        public int Recovery_model { get; set; }
        public string Recovery_model_desc { get; set; }
        public string Fulltext_Enabled { get; set; }
        public string Autoshrink_on { get; set; }
        /// <summary>
        /// Starts true for each new instance unless a caller sets it otherwise.
        /// </summary>
        public bool IsDatabaseDataCube { get; set; } = true;

        /// <summary>
        /// Static, so one list is shared process-wide; nothing here creates it, so it stays null
        /// until assigned.
        /// </summary>
        public static List<SqlDatabases> ListDatabases;
    }
}
