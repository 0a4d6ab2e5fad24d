/*
 * PowerBi is both the record for one .pbix file, with its name, last write time and full path, and
 * the lister that fills two lists of such records. Get_PowerBI_Files_User scans a Datacube folder
 * under the user's personal folder. Get_PowerBI_Files_Individual scans the folder taken from
 * Statics.Path_PowerBI_Data. Each scans recursively and creates its folder first if it is missing.
 * Failures are shown in a warning message box instead of being thrown.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.Json;
using System.Windows.Forms;

namespace TelroVo.DataCube.Parameter
{
	public class PowerBi
	{

		#region Properties
		/// <summary>
		/// Both path initializers run for every new PowerBi, including each file record built in
		/// the loops below.
		/// </summary>
		public string Path_PathPowerBi_User { get; set; } = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), "Datacube");

		public string Path_PathPowerBi_Standard { get; set; } = Statics.Path_PowerBI_Data;

		public string Dateiname { get; set; }

		public DateTime Aenderung { get; set; }

		public string Path_Datei { get; set; }

		public List<PowerBi> ListPowerBiDateienUser { get; set; }

		public List<PowerBi> ListPowerBiDateienIndividual { get; set; }

		#endregion

		#region Kon­struk­to­ren
		public PowerBi() {
			// Nothing to do
		}
		#endregion

		#region Metho­den

		public void Get_PowerBI_Files_User()
		{
			try
			{
				if (!Directory.Exists(Path_PathPowerBi_User))
				{
					Directory.CreateDirectory(Path_PathPowerBi_User);
				}
				// The list is replaced before the scan. If the scan throws, the list stays empty,
				// while a failure in CreateDirectory leaves the previous list, which may be null.
				ListPowerBiDateienUser = new List<PowerBi>();
				foreach (var path in Directory.EnumerateFiles(Path_PathPowerBi_User, "*.pbix", SearchOption.AllDirectories).ToList())
				{
					PowerBi ps = new PowerBi();
					FileInfo fileInfo = new FileInfo(path);
					ps.Dateiname = fileInfo.Name;
					ps.Aenderung = fileInfo.LastWriteTime;
					ps.Path_Datei = fileInfo.FullName;

					ListPowerBiDateienUser.Add(ps);
				}
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, "Get_PowerBI_Files_User", MessageBoxButtons.OK, MessageBoxIcon.Warning);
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
				// A plain case-insensitive string comparison. When both paths name the same
				// folder, this list stays empty and those files appear only in the user list. A
				// trailing backslash on one side makes the two paths differ.
				if (!Path_PathPowerBi_Standard.ToLower().Equals(Path_PathPowerBi_User.ToLower()))
				{
					foreach (var path in Directory.EnumerateFiles(Path_PathPowerBi_Standard, "*.pbix", SearchOption.AllDirectories).ToList())
					{
						PowerBi ps = new PowerBi();
						FileInfo fileInfo = new FileInfo(path);
						ps.Dateiname = fileInfo.Name;
						ps.Aenderung = fileInfo.LastWriteTime;
						ps.Path_Datei = fileInfo.FullName;

						ListPowerBiDateienIndividual.Add(ps);
					}
				}
			}
			catch (Exception ex)
			{
				MessageBox.Show(ex.Message, "Get_PowerBI_Files_Individual", MessageBoxButtons.OK, MessageBoxIcon.Warning);
			}
		}

		#endregion

	}
}
