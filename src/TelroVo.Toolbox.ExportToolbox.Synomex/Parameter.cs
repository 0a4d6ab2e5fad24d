using System;
using System.Data;

namespace TelroVo.Toolbox.ExportToolbox.Synomex
{
    /// <summary>
    /// Programmparameter: der Konfigurationsleser der DesktopTools (ParameterImport) unter dem
    /// Namen, den die Export-Toolbox verwendet, mit den Anmelde- und SQL-Server-Angaben.
    /// </summary>
    public class Parameter : TelroVo.Toolbox.DesktopTools.Parameter.ParameterImport
    {
        public string AddisonUser { get => User; set => User = value; }
        public string AddisonPassword { get => Password; set => Password = value; }

        public string SqlServer { get; set; } = string.Empty;
        public string SqlDatenbank { get; set; } = string.Empty;
        public string SqlUser { get; set; } = string.Empty;
        public string SqlPassword { get; set; } = string.Empty;

        public string AusgeziffertDebitorVon { get; set; } = string.Empty;
        public string AusgeziffertDebitorBis { get; set; } = string.Empty;
        public string AusgeziffertKreditorVon { get; set; } = string.Empty;
        public string AusgeziffertKreditorBis { get; set; } = string.Empty;

        public void Get_Lizenz()
        {
            ImportLizenz();
        }

        /// <summary>
        /// Liest alle Konfigurationsdateien (Einstellungen, Anmeldung, Manuell/Automatik, Pfade,
        /// Automatik-Mandanten).
        /// </summary>
        public void Get_Einstellungen(string Start_Art)
        {
            ImportKonfigurationen();
        }

        /// <summary>
        /// Die Automatik-Mandanten stehen nach Get_Einstellungen in DtlMandantenAutomatik.
        /// </summary>
        public void Get_AutomatikMandanten(string Start_Art)
        {
        }

        /// <summary>
        /// Exportpfade je Mandant; Mandant 0 ist der Standardpfad.
        /// </summary>
        public void Get_Pfadangaben(Steuerung steuerung, string Path_Export_Standard, string Start_Art)
        {
            steuerung.dictPfadangaben.Clear();
            steuerung.dictPfadangaben[0] = Path_Export_Standard;
            foreach (DataRow row in DtlPfade.Rows)
            {
                int mandant = Convert.ToInt32(row["Mandant"]);
                if (mandant != 0)
                {
                    steuerung.dictPfadangaben[mandant] = Convert.ToString(row["Pfad"]);
                }
            }
        }
    }
}
