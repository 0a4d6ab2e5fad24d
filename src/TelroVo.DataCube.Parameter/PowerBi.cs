/*
 * Scans two folders for Power BI .pbix files and stores name, last write time and full path for
 * each. The same class serves both as one file entry and as the holder of the two result lists.
 * Each scan creates its folder if missing, replaces its list, and walks all subfolders. Errors end
 * the scan with a message box, leaving the list with whatever was found so far.
 */
using System;
using System.IO;
using System.Text.Json;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Linq;

namespace TelroVo.DataCube.Parameter
{
    public class PowerBi
    {
        public string Dateiname { get; set; }
        public DateTime Aenderung { get; set; }
        public string Path_Datei { get; set; }
        /// <summary>
        /// The initializer runs for every instance, including each entry created during a scan. It
        /// points to Documents\Datacube.
        /// </summary>
        public string Path_PathPowerBi_User { get; set; } = System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Datacube");
        /// <summary>
        /// Statics.Path_PowerBI_Data is read once, when the instance is constructed; later changes
        /// to it are not seen by this instance.
        /// </summary>
        public string Path_PathPowerBi_Standard { get; set; } = Statics.Path_PowerBI_Data;
        public List<PowerBi> ListPowerBiDateienUser { get; set; }
        public List<PowerBi> ListPowerBiDateienIndividual { get; set; }

        public void Get_PowerBI_Files_User()
        {
            try
            {
                if (!Directory.Exists(Path_PathPowerBi_User))
                {
                    Directory.CreateDirectory(Path_PathPowerBi_User);
                }
                // If creating the folder throws, control skips this line and the list keeps its
                // previous value.
                ListPowerBiDateienUser = new List<PowerBi>();
                string[] FileUser = Directory.EnumerateFiles(Path_PathPowerBi_User, "*.pbix", SearchOption.AllDirectories).ToList().ToArray();
                foreach (string file in FileUser)
                {
                    PowerBi Selection = new PowerBi();
                    FileInfo fileInfo = new FileInfo(file);
                    Selection.Dateiname = fileInfo.Name;
                    Selection.Aenderung = fileInfo.LastWriteTime;
                    Selection.Path_Datei = fileInfo.FullName;
                    ListPowerBiDateienUser.Add(Selection);
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Get_PowerBI_Files_User", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
        public void Get_PowerBI_Files_Individual()
        {
            try
            {
                if (!Directory.Exists(Path_PathPowerBi_Standard))
                {
                    Directory.CreateDirectory(Path_PathPowerBi_Standard);
                }
                ListPowerBiDateienIndividual = new List<PowerBi>();
                // The standard folder is skipped when it matches the user folder after
                // lowercasing, so the same files are not listed twice and this list stays empty.
                // Paths that differ only in trailing separators or in form still count as
                // different.
                if (!Path_PathPowerBi_Standard.ToLower().Equals(Path_PathPowerBi_User.ToLower()))
                {
                    string[] FileUser = Directory.EnumerateFiles(Path_PathPowerBi_Standard, "*.pbix", SearchOption.AllDirectories).ToList().ToArray();
                    foreach (string file in FileUser)
                    {
                        PowerBi Selection = new PowerBi();
                        FileInfo fileInfo = new FileInfo(file);
                        Selection.Dateiname = fileInfo.Name;
                        Selection.Aenderung = fileInfo.LastWriteTime;
                        Selection.Path_Datei = fileInfo.FullName;
                        ListPowerBiDateienIndividual.Add(Selection);
                    }
                }
            }
            catch (Exception e)
            {
                MessageBox.Show(e.Message, "Get_PowerBI_Files_Individual", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }
    }
}
