/*
 * Carries the settings for one run: the selected client number and name, the year range, the file
 * and import paths, and a period range that runs from 1 to 14 unless changed.
 */
using Microsoft.VisualBasic;
using System;

namespace TelroVo.Toolbox.Saldenabgleich.Salden
{
    public class Faktoren
    {

        public long Mandant_Nummer { get; set; }
        public string Mandant_Name { get; set; }
        public DateTime Jahr_Von { get; set; }
        public DateTime Jahr_Bis { get; set; }
        public string Datei_Saldenabgleich { get; set; }
        public string Path_Import { get; set; }

        public int Periode_Von { get; set; } = 1; //Default 1
        public int Periode_Bis { get; set; } = 14; //Default 14

    }

}
