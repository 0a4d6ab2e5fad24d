/*
 * Holds one settable string, Master; the empty constructor leaves it null.
 */
using System.Text.Json;

namespace TelroVo.DataCube.Parameter
{
	public class MasterJson
	{

		#region Properties
		
		public string Master { get; set; }
		
		#endregion

		#region Kon­struk­to­ren

		public MasterJson() {
			// Nothing to do
		}

		#endregion

	}
}
