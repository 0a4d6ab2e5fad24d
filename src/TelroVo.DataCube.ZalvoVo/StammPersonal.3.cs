/*
 * Holds one record of person data as properties that code outside the class can only read, because
 * every setter is private. Each date comes with integer parts for its year, month and, for most
 * dates, day. These parts are recomputed from the date on every read, so they always match it.
 * Text properties start empty and dates start at one shared fixed default, so an unfilled record
 * still returns non-null strings and valid date parts. Five identifier-like strings near the end
 * are the exception and start as null.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;


namespace TelroVo.DataCube.ZalvoVo
{
	public partial class StammPersonal: IDataItem
	{
		/// <summary>
		/// Convert.ToInt32 receives an int here, so the result is simply Austritt.Year. Because the
		/// getter reads Austritt on each call, a later change to Austritt shows up at once. While
		/// Austritt still holds its default, Austritt_Jahr, _Monat and _Tag return that default's
		/// year, month and day, not 0.
		/// </summary>
		public int Austritt_Jahr { get { return Convert.ToInt32(this.Austritt.Year); }}
		public int Austritt_Monat { get { return Convert.ToInt32(this.Austritt.Month); }}
		public int Austritt_Tag { get { return Convert.ToInt32(this.Austritt.Day); }}
		/// <summary>
		/// The initializer means Austritt is never DateTime.MinValue before assignment, so an unset
		/// date can be recognised only by comparing it with this same default.
		/// </summary>
		public System.DateTime Austritt { get; private set; } = new DateTime(1899, 12, 30);
		public string Email { get; private set; } = String.Empty;
		public int Eintritt_Jahr { get { return Convert.ToInt32(this.Eintritt.Year); }}
		public int Eintritt_Monat { get { return Convert.ToInt32(this.Eintritt.Month); }}
		public int Eintritt_Tag { get { return Convert.ToInt32(this.Eintritt.Day); }}
		/// <summary>
		/// Eintritt and GebDatum share the default used by Austritt, and their _Jahr, _Monat and
		/// _Tag parts are derived in the same way.
		/// </summary>
		public System.DateTime Eintritt { get; private set; } = new DateTime(1899, 12, 30);
		public string Fax { get; private set; } = String.Empty;
		public string Geschlecht { get; private set; } = String.Empty;
		public int GebDatum_Jahr { get { return Convert.ToInt32(this.GebDatum.Year); }}
		public int GebDatum_Monat { get { return Convert.ToInt32(this.GebDatum.Month); }}
		public int GebDatum_Tag { get { return Convert.ToInt32(this.GebDatum.Day); }}
		public System.DateTime GebDatum { get; private set; } = new DateTime(1899, 12, 30);
		public string Mobil { get; private set; } = String.Empty;
		/// <summary>
		/// Numeric properties have no initializer and start at 0, so a 0 in Mandant, PersNummer or
		/// AbrGruppe cannot be told apart from an assigned zero.
		/// </summary>
		public int Mandant { get; private set; }
		public string Name { get; private set; } = String.Empty;
		public string Nation { get; private set; } = String.Empty;
		public long PersNummer { get; private set; }
		public string Ort { get; private set; } = String.Empty;
		public string PLZ { get; private set; } = String.Empty;
		public string Staatsangeh { get; private set; } = String.Empty;
		public string StammKst { get; private set; } = String.Empty;
		public string Strasse { get; private set; } = String.Empty;
		public string Telefon { get; private set; } = String.Empty;
		public string Vorname { get; private set; } = String.Empty;
		public string Familienstand { get; private set; } = String.Empty;
		public string Konfession { get; private set; } = String.Empty;
		public string KonfessionEG { get; private set; } = String.Empty;
		public string Kirchensteuerpflicht { get; private set; } = String.Empty;
		/// <summary>
		/// AbrMonatFirst, AbrMonatLast and AbrMonat expose only _Year and _Month parts, and no day
		/// part.
		/// </summary>
		public System.DateTime AbrMonatFirst { get; private set; } = new DateTime(1899, 12, 30);
		public int AbrMonatFirst_Year { get { return Convert.ToInt32(this.AbrMonatFirst.Year); }}
		public int AbrMonatFirst_Month { get { return Convert.ToInt32(this.AbrMonatFirst.Month); }}
		public System.DateTime AbrMonatLast{ get; private set; } = new DateTime(1899, 12, 30);
		public int AbrMonatLast_Year { get { return Convert.ToInt32(this.AbrMonatLast.Year); }}
		public int AbrMonatLast_Month { get { return Convert.ToInt32(this.AbrMonatLast.Month); }}
		public int AbrGruppe { get; private set; }
		/// <summary>
		/// AbrMonat is declared further down, but declaration order does not matter for properties,
		/// so these getters read whatever AbrMonat holds when they are called.
		/// </summary>
		public int AbrMonat_Year { get { return Convert.ToInt32(this.AbrMonat.Year); }}
		public int AbrMonat_Month { get { return Convert.ToInt32(this.AbrMonat.Month); }}
		public string PortalStatus { get; private set; } = String.Empty;
		public string PortalLohnTyp { get; private set; } = String.Empty;
		public string PortalBeantragt { get; private set; } = String.Empty;
		public string PortalDeaktiviert { get; private set; } = String.Empty;
		public string PortalLogin { get; private set; } = String.Empty;
		public string PortalAusschluss { get; private set; } = String.Empty;
		/// <summary>
		/// Adding zero hour, minute and second gives the same value as the date-only default used
		/// elsewhere. Its _Year, _Month and _Day parts ignore the time of day.
		/// </summary>
		public System.DateTime AbrZeitpunkt { get; private set; } = new DateTime(1899, 12, 30, 0, 0, 0);
		public int AbrZeitpunkt_Year { get { return Convert.ToInt32(this.AbrZeitpunkt.Year); }}
		public int AbrZeitpunkt_Month { get { return Convert.ToInt32(this.AbrZeitpunkt.Month); }}
		public int AbrZeitpunkt_Day { get { return Convert.ToInt32(this.AbrZeitpunkt.Day); }}
		public int AbschlagZahlung { get; private set; }
		public int AbschlagZuVerr { get; private set; }
		public int Abteilung { get; private set; }
		public double AnzKiFreibetr { get; private set; }
		public string Stammktr { get; private set; } = String.Empty;
		public string Personengruppe { get; private set; } = String.Empty;
		public string RVVersnr { get; private set; } = String.Empty;
		public string TaetigkSchlNeu { get; private set; } = String.Empty;
		public string TaetigkSchlNeuBezeichnung { get; private set; } = String.Empty;
		public string Status { get; private set; } = String.Empty;
		public string KVSchl { get; private set; } = String.Empty;
		public string RVSchl { get; private set; } = String.Empty;
		public string AVSchl { get; private set; } = String.Empty;
		public string PVSchl { get; private set; } = String.Empty;
		public string KVKasse { get; private set; } = String.Empty;
		public string KVKasseBez { get; private set; } = String.Empty;
		public string KVKasseBetrNr { get; private set; } = String.Empty;
		public string RVKasse { get; private set; }  = String.Empty;
		public string RVKasseBetrNr { get; private set; }  = String.Empty;
		public string RVKasseBez { get; private set; }  = String.Empty;
		public string ULKasse { get; private set; } = String.Empty;
		public string ULKasseBetrNr { get; private set; } = String.Empty;
		public string ULKasseBez { get; private set; } = String.Empty;
		public string GFKasse { get; private set; } = String.Empty;
		public string GFKasseBez { get; private set; } = String.Empty;
		public string PKVersichert { get; private set; } = String.Empty;
		public string InLandwirtschaftlKasse { get; private set; } = String.Empty;
		public string Steuerklasse { get; private set; } = String.Empty;
		public string STIDNR { get; private set; } = String.Empty;
		public int MitarbeiterTyp { get; private set; }
		public System.DateTime AbrMonat { get; private set; } = new DateTime(1899, 12, 30);
		public int DLS_Pers_Version { get; private set; }
		public long DLS_Pers_Nr { get; private set; }
		public string AbrPrgVersion { get; private set; } = String.Empty;
		public string AbrStatus { get; private set; } = String.Empty;
		public string AbrStatusSimuliert { get; private set; } = String.Empty;
		public string AbrStatusTxt { get; private set; } = String.Empty;
		public string AbrTyp { get; private set; } = String.Empty;
		public string AbrUser { get; private set; } = String.Empty;
		public string AbteilungBez { get; private set; } = String.Empty;
		/// <summary>
		/// Lohnsatz1 to Lohnsatz5 are separate doubles that start at 0, with no indexed access, so
		/// code that goes through them must name each one.
		/// </summary>
		public double Lohnsatz1 { get; private set; }
		public double Lohnsatz2 { get; private set; }
		public double Lohnsatz3 { get; private set; }
		public double Lohnsatz4 { get; private set; }
		public double Lohnsatz5 { get; private set; }
		public string AbwBetriebsstaette { get; private set; } = String.Empty;
		public string AbwBetriebsstaetteBez { get; private set; } = String.Empty;
		public string SchwerbehinderterMensch { get; private set; } = String.Empty;
		public string Mehrfachbesch { get; private set; } = String.Empty;
		public string BeschaeftArt { get; private set; } = String.Empty;
		public string VergModell { get; private set; } = String.Empty;
		public string BefreiungRV2013 { get; private set; } = String.Empty;
		public string StatusKZAnmeld { get; private set; } = String.Empty;
		public string ImmatrikuliertVon { get; private set; } = String.Empty;
		public string ImmatrikuliertBis { get; private set; } = String.Empty;
		public string AufenthaltVon { get; private set; } = String.Empty;
		public string AufenthaltBis { get; private set; } = String.Empty;
		public string ArbErlaubnVon { get; private set; } = String.Empty;
		public string ArbErlaubnBis { get; private set; } = String.Empty;
		public string DlsId { get; private set; } = String.Empty;
		/// <summary>
		/// OrgId, OrgIdName, MandantId, PersId and Nr_Name have no initializer, so unlike the
		/// strings above they read null until set. Code that concatenates or compares them must
		/// allow for null.
		/// </summary>
		public string OrgId { get; private set; }
		public string OrgIdName { get; private set; }
		public string MandantId { get; private set; }
		public string PersId { get; private set; }
		/// <summary>
		/// Exportdatum also has no initializer, so it starts at DateTime.MinValue rather than at
		/// the fixed default used by the other dates.
		/// </summary>
		public System.DateTime Exportdatum { get; private set; }
		public string Nr_Name { get; private set; }
		
		public int PBI_Betriebzugeh { get; private set; }
		
		
		/// <summary>
		/// A private map from string keys to int values, created empty with each instance and not
		/// exposed outside the class.
		/// </summary>
		private Dictionary <String, int> DictPersonal = new Dictionary<String, int>();
		
		/// <summary>
		/// The constructor does nothing itself; all the defaults above come from the property
		/// initializers, which run before its body.
		/// </summary>
		public StammPersonal()
		{
		}
	}
}
