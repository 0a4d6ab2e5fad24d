/*
 * Holds one record of UKTO account data: identifiers, texts, twelve numbered UKTO_Saldo values and
 * export details. Every setter is private, so after construction only code inside the class can
 * change the values.
 */
using System;
using System.Xml.Serialization;


namespace TelroVo.DataCube.ZalvoVo
{
	public class StammUnterkonto : IDataItem
	{
		public int Mandant { get; private set; }
		public string KONTO { get; private set; }
		public string UKTO_KONTONR { get; private set; }
		public string UKTO_KONTOBEZEICHNUNG { get; private set; }
		public string KURZBEZ { get; private set; }
		public string KONTENART { get; private set; }
		/// <summary>
		/// The twelve UKTO_Saldo values start at 0 and are separate properties, with no total and
		/// no indexed access.
		/// </summary>
		public double UKTO_Saldo1 { get; private set; } = 0;
		public double UKTO_Saldo2 { get; private set; } = 0;
		public double UKTO_Saldo3 { get; private set; } = 0;
		public double UKTO_Saldo4 { get; private set; } = 0;
		public double UKTO_Saldo5 { get; private set; } = 0;
		public double UKTO_Saldo6 { get; private set; } = 0;
		public double UKTO_Saldo7 { get; private set; } = 0;
		public double UKTO_Saldo8 { get; private set; } = 0;
		public double UKTO_Saldo9 { get; private set; } = 0;
		public double UKTO_Saldo10 { get; private set; } = 0;
		public double UKTO_Saldo11 { get; private set; } = 0;
		public double UKTO_Saldo12 { get; private set; } = 0;
		/// <summary>
		/// The string properties have no initializer and read null until set, while
		/// WirtschaftsjahrAnfang and Exportdatum start at DateTime.MinValue.
		/// </summary>
		public string OrgIdName { get; private set; }
		public string MandantId { get; private set; }
		public string WjId { get; private set; }
		public string Wirtschaftsjahr { get; private set; }
		public DateTime WirtschaftsjahrAnfang { get; private set; }
		public DateTime Exportdatum { get; private set; }
		public string Konto_Ukto_KurzBez { get; private set; }
	}
}
