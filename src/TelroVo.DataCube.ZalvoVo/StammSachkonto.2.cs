/*
 * Holds one record of account data: codes and texts, integer settings, and twelve numbered
 * Planzahl values plus PlanzahlGesamt. Only Mandant, KONTO and UNTERKONTENJA have public setters,
 * so outside code can change just those three. Every other property can be set only by code inside
 * the class.
 */
using System;
using System.Xml.Serialization;


namespace TelroVo.DataCube.ZalvoVo
{
	public class StammSachkonto : IDataItem
	{
		public int Mandant { get; set; }
		public string KONTO { get; set; }
		public string KURZBEZ { get; private set; }
		public string BEZEICHNUNG { get; private set; }
		public string KONTENART { get; private set; }
		public string STEUERSLBeginnWJ { get; private set; }
		public string STEUERSLEndeWJ { get; private set; }
		public int KOST1EiNGABE { get; private set; }
		public int KOST2EINGABE { get; private set; }
		public int GESPERRT { get; private set; }
		/// <summary>
		/// The string properties here have no initializer and read null until set.
		/// </summary>
		public string HINWEIS { get; private set; }
		public int UNTERKONTENJA { get; set; }
		
		public string OrgIdName { get; private set; }
		public string MandantId { get; private set; }
		public string WjId { get; private set; }
		public string Wirtschaftsjahr { get; private set; }
		/// <summary>
		/// WirtschaftsjahrAnfang and Exportdatum have no initializer and start at
		/// DateTime.MinValue.
		/// </summary>
		public DateTime WirtschaftsjahrAnfang { get; private set; }
		public DateTime Exportdatum { get; private set; }
		public string Konto_KurzBez { get; private set; }
		/// <summary>
		/// PlanzahlGesamt is stored separately from Planzahl1 to Planzahl12, not computed from
		/// them, so nothing here keeps it equal to their sum.
		/// </summary>
		public double PlanzahlGesamt { get; private set; } = 0;
		public double Planzahl1 { get; private set; } = 0;
		public double Planzahl2 { get; private set; } = 0;
		public double Planzahl3 { get; private set; } = 0;
		public double Planzahl4 { get; private set; } = 0;
		public double Planzahl5 { get; private set; } = 0;
		public double Planzahl6 { get; private set; } = 0;
		public double Planzahl7 { get; private set; } = 0;
		public double Planzahl8 { get; private set; } = 0;
		public double Planzahl9 { get; private set; } = 0;
		public double Planzahl10 { get; private set; } = 0;
		public double Planzahl11 { get; private set; } = 0;
		public double Planzahl12 { get; private set; } = 0;
	}
}
