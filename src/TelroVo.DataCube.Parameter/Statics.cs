/*
 * Holds process-wide static settings shared by every caller: batch sizes, timeouts, edition and
 * platform flags, data paths, database lists and per-module license switches. Nothing here is
 * per-instance, so any assignment is seen everywhere at once. Two methods switch on a preset group
 * of licenses and platform flags when their edition flag is already true, so the edition flag must
 * be set before either is called. A small helper cuts strings to a maximum length.
 */
using System;
using System.Collections.Generic;
using System.IO;

namespace TelroVo.DataCube.Parameter
{
    public class Statics
    {
        public static long BatchSizeValueDelete { get; set; } = 10000;
        public static long BatchSizeValueInsert { get; set; } = 80000;

        public static int TimeoutConnect { get; set; } = 10;
        public static int TimeoutDelete { get; set; } = 5 * 60;
        public static int TimeoutInsert { get; set; } = 0;
        public static int TimeoutShrink { get; set; } = 5 * 60;
        public static int TimeoutBatchSize { get; set; } = 5 * 60;
        public static bool BatchSizeAktiviert { get; set; } = true;

        public static bool TAA { get; set; } = false;
        public static bool SME { get; set; } = false;
        public static bool IsVorabstand { get; set; } = false;
        public static bool AdcMicrosoftFabric { get; set; } = false;
        public static bool AdcMicrosoftAzure { get; set; } = false;


        public static bool IsDeveloperEdition { get; set; } = false;
        public static bool ApplicationRunOnpremise { get; set; } = true;


        public static bool SQL_Connection_Server { get; set; } = true;

       
        
        /// <summary>
        /// Only the data path starts as an empty string; the other three stay null until assigned.
        /// </summary>
        public static string _Addison_datapath { get; set; } = string.Empty;
        public static string _Addison_zmisdata { get; set; }
        public static string _Addison_serverpath { get; set; }
        public static string _Addison_accesspath { get; set; }
       
        
        public static string Path_Addison_Data { get; set; } = string.Empty;
        /// <summary>
        /// Both this path and the log file path default to the same "Datacube" folder under the
        /// user's Personal folder.
        /// </summary>
        public static string Path_PowerBI_Data { get; set; } = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Datacube");
        public static string Path_Logfile { get; set; } = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Datacube");


        /// <summary>
        /// No initializer, so both lists are null until someone assigns them.
        /// </summary>
        public static List<DbCfg> List_MultiDb { get; set; }
        public static List<ToMain> List_ToMain { get; set; }

        public static bool MultiDB { get; set; }
        public static bool Has_Kanzlei { get; set; }

        public static bool Datacube_Lizenz_BBS_Entry { get; set; }
        public static bool Datacube_Lizenz_Fibu { get; set; }
        public static bool Datacube_Lizenz_Controlling { get; set; }
        public static bool Datacube_Lizenz_Lohn { get; set; }
        public static bool Datacube_Lizenz_Datenbankstatistik { get; set; }
        public static bool Datacube_Lizenz_JournalEntryTest { get; set; }
        public static bool Datacube_Lizenz_Kanzlei { get; set; }
        public static bool Datacube_Lizenz_Bilanzanalyse { get; set; }
        public static bool Datacube_Lizenz_DigitalDashboard { get; set; }
        public static bool Datacube_Lizenz_Elster { get; set; }
        /// <summary>
        /// The only license switch that defaults to true; every other one starts false.
        /// </summary>
        public static bool Datacube_Lizenz_Standardvorlage { get; set; } = true;
        public static bool Datacube_Lizenz_Mandantenanalyse { get; set; }
        public static bool Datacube_Lizenz_Steuern { get; set; }

        /// <summary>
        /// Does nothing unless IsVorabstand is true, and never clears flags it did not set. Azure,
        /// Fabric and Elster are set opposite to SetEntwicklerFeatures, so if both edition flags
        /// are true, whichever method runs last decides those three.
        /// </summary>
        public static void SetVorabstandFeatures()
        {
            
            if (Statics.IsVorabstand)
            {
                Statics.AdcMicrosoftAzure = false;
                Statics.AdcMicrosoftFabric = false;
                Statics.Datacube_Lizenz_Fibu = true;
                Statics.Datacube_Lizenz_JournalEntryTest = true;
                Statics.Datacube_Lizenz_Controlling = true;
                Statics.Datacube_Lizenz_Datenbankstatistik = true;
                Statics.Datacube_Lizenz_Elster = false;
            }
        }

        public static void SetEntwicklerFeatures()
        {
            // The other four licenses match the Vorabstand preset, so only Azure, Fabric and
            // Elster differ between the two presets.
            if (Statics.IsDeveloperEdition)
            {
                Statics.AdcMicrosoftAzure = true;
                Statics.AdcMicrosoftFabric = true;
                Statics.Datacube_Lizenz_Fibu = true;
                Statics.Datacube_Lizenz_JournalEntryTest = true;
                Statics.Datacube_Lizenz_Controlling = true;
                Statics.Datacube_Lizenz_Datenbankstatistik = true;
                Statics.Datacube_Lizenz_Elster = true;
            }
        }

        /// <summary>
        /// Returns value unchanged when it is null, empty or no longer than maxLength. Otherwise it
        /// keeps the first maxLength characters, e.g. ("abcdef", 3) gives "abc".
        /// </summary>
        public static string Truncate(string value, int maxLength)
        {
            if (string.IsNullOrEmpty(value))
            {
                return value;
            }
            // A negative maxLength with a non-empty value reaches Substring and throws
            // ArgumentOutOfRangeException.
            if (value.Length > maxLength)
            {
                return value.Substring(0, maxLength);
            }
            return value;
        }

    }

   
}
