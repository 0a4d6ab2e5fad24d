/*
 * Holds one record of SteuerSL data: a number, texts, a percentage, report key numbers and several
 * account fields, all settable only from inside the class.
 */
using System;


namespace TelroVo.DataCube.ZalvoVo
{
	public class SteuerSL : IDataItem
	{
		public int KontenRahmen { get; private set; }
		public int Nummer { get; private set; }
		/// <summary>
		/// Built on each read from Nummer and Bezeichnung, so Nummer 19 with Bezeichnung "X" gives
		/// "19 - X", while the empty default Bezeichnung gives "19 - ".
		/// </summary>
		public string Nr_Bezeichnung { get { return Nummer.ToString() + " - " + Bezeichnung; }}
		public string Bezeichnung { get; private set; } = String.Empty;
		public string Art { get; private set; } = String.Empty;
		public double Prozentsatz { get; private set; } = 0;
		public int UStVAKeZi { get; private set; }
		public int UStJEKeZi { get; private set; }
		public string Rechenformel { get; private set; } = String.Empty;
		public string KontoAusbuchung { get; private set; } = String.Empty;
		public string KontoErwerbST { get; private set; } = String.Empty;
		public string KontoNichtFaellig { get; private set; } = String.Empty;
		public string KontoSkonto { get; private set; } = String.Empty;
		public string KontoSteuer { get; private set; } = String.Empty;
		public string OrgId { get; private set; }
		public string OrgIdName { get; private set; }
		public string SslId { get; private set; }
		/// <summary>
		/// DateTime.Now is read once when each instance is created, in local time, and stays until
		/// a value is set.
		/// </summary>
		public DateTime Exportdatum { get; private set; } = DateTime.Now;
	}
}
