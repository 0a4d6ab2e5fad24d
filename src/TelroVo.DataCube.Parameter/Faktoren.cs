/*
 * Faktoren holds the settings a run works with: SQL and Addison logins and paths, year counts and
 * bounds, batch sizes and timeouts, and switches for each project and each export or import step.
 * The second constructor builds a copy of an existing instance, one member at a time. The two
 * static helpers use no instance state. They read a delimited text file into rows of fields. First
 * they write a converted copy of the file, with its line breaks rewritten and the quotes „ and “
 * removed. Then they parse that copy line by line, retrying a line without quote handling when
 * quoted parsing throws.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace TelroVo.DataCube.Parameter
{
	public class Faktoren
	{

		#region Properties

		/// <summary>
		/// Starts as an empty list, so a new instance never holds null here. The copy constructor
		/// passes on this same list object, not a new list.
		/// </summary>
		public List<string> ListMandant_VonBis { get; set; } = new List<string>();

		public string OrgId { get; set; } = "000000000-0000-0000-0000-000000000000";

		public string OrgIdName { get; set; } = "dbkanz";

		public string AddisonUser { get; set; }

		public string AddisonPassword { get; set; }

		public string SqlUser { get; set; }

		public string SqlPassword { get; set; }

		public string SqlServer { get; set; }

		public string SqlDbo { get; set; }

		public string ProfileFile { get; set; }

		public int AnzahlVorjahre { get; set; }

		public int AnzahlVorjahre_Ausgezifferte { get; set; }

		public int AlterWjMax { get; set; }

		public int BuKrSaldenliste { get; set; }

		public int Lohn_AnzahlVorjahre { get; set; }

		public int Lohn_JuengstesJahr { get; set; }

		public string AddisonDB_Beschreibung { get; set; } = "Beschreibung";

		public int AddisonDB_LfdNummer { get; set; }

		public string AddisonDB_Ordner { get; set; } = "dbkanz";

		public string AddisonDB_ToMainSection { get; set; } = "StandardDB";

		public bool AddisonDB_MultiDB { get; set; }

		public string AddisonDB_DataPath { get; set; }

		public string AddisonDB_AccessPath { get; set; } = string.Empty;

		public string AddisonDB_ServerPath { get; set; }

		public string AddisonDB_Server { get; set; }

		public string Path_AddisonData { get; set; }

		public string Path_PowerBI_Data { get; set; }

		public string Path_Logfile { get; set; }

		public string Path_DaltetecLohn_Data { get; set; }

		/// <summary>
		/// The default batch sizes are 10000 for delete and 80000 for insert. Both are longs, while
		/// all the timeouts below are ints.
		/// </summary>
		public long BatchSizeValueDelete { get; set; } = 10000;

		public long BatchSizeValueInsert { get; set; } = 80000;

		/// <summary>
		/// TimeoutConnect, TimeoutDelete, TimeoutShrink and TimeoutBatchSize start at 10, 300, 300
		/// and 300. TimeoutInsert has no initializer, so it starts at 0.
		/// </summary>
		public int TimeoutConnect { get; set; } = 10;

		public int TimeoutDelete { get; set; } = 300;

		public int TimeoutInsert { get; set; }

		public int TimeoutShrink { get; set; } = 300;

		public int TimeoutBatchSize { get; set; } = 300;

		/// <summary>
		/// Starts true, unlike the other bools in this class without an initializer, which start
		/// false.
		/// </summary>
		public bool BatchSizeAktiviert { get; set; } = true;

		public string MandantGuid { get; set; } = "0000-0000-0000-0000-0000";

		/// <summary>
		/// Both year bounds default to 30 December 1899, the value DateTime.FromOADate(0) returns,
		/// until real bounds are assigned.
		/// </summary>
		public DateTime JahrVon { get; set; } = new DateTime(1899, 12, 30);

		public DateTime JahrBis { get; set; } = new DateTime(1899, 12, 30);

		public bool Chk_dbo_ACube_2024 { get; set; }

		#region Projekt
		/// <summary>
		/// Project switches; each starts false.
		/// </summary>
		public bool Projekt_Fibu { get; set; }

		public bool Projekt_Lohn { get; set; }

		public bool Projekt_Controlling { get; set; }

		public bool Projekt_ZMIS { get; set; }

		public bool Projekt_Kanzlei { get; set; }
		#endregion

		#region Addison Export

		/// <summary>
		/// Export switches; each starts false until set from outside.
		/// </summary>
		public bool Chk_Auto_Mandant { get; set; }

		public bool Chk_Auto_Debitoren { get; set; }

		public bool Chk_Auto_Kreditoren { get; set; }

		public bool Chk_Auto_Sachkonten { get; set; }

		public bool Chk_Auto_Unterkonten { get; set; }

		public bool Chk_Auto_Kost1 { get; set; }

		public bool Chk_Kost1_Bewegungen { get; set; }

		public bool Chk_Auto_Kost2 { get; set; }

		public bool Chk_Kost2_Bewegungen { get; set; }

		public bool Chk_Auto_Kanzlei { get; set; }

		public bool Chk_Tax_Elster { get; set; }

		public bool Chk_BilanzGuv { get; set; }

		public bool Chk_Auto_Personal { get; set; }

		public bool Chk_Lohn_Krankenkassen { get; set; }

		public bool Chk_Lohn_Lohnarten { get; set; }

		public bool Chk_Lohn_Lohnbewegung { get; set; }

		public bool Chk_Lohn_Lohnkonten { get; set; }

		public bool Chk_Lohn_LohnStatus { get; set; }

		public bool Chk_Lohn_Dls { get; set; }

		public bool Chk_Auto_SslZkd { get; set; }

		public bool Chk_Auto_Kblatt_Debitoren { get; set; }

		public bool Chk_Auto_Kblatt_Kreditoren { get; set; }

		public bool Chk_Auto_Kblatt_Sachkonten { get; set; }

		public bool Chk_Auto_Salden_Debitoren { get; set; }

		public bool Chk_Auto_Salden_Kreditoren { get; set; }

		public bool Chk_Auto_Salden_Sachkonten { get; set; }

		public bool Chk_Auto_Op_Debitoren { get; set; }

		public bool Chk_Auto_Op_Kreditoren { get; set; }

		public bool Chk_Auto_Ausgez_Debitoren { get; set; }

		public bool Chk_Auto_Ausgez_Kreditoren { get; set; }

		#endregion

		#region Addison Import
		public bool Chk_DALTETEC_Lohn { get; set; }
		#endregion

		/// <summary>
		/// The Cbx_ values are ints starting at 0. The two Opt_ values below are independent bools.
		/// </summary>
		public int Cbx_Expandieren { get; set; }

		public int Cbx_Kostaufteilung { get; set; }

		public int Cbx_Sql_Aktualisieren { get; set; }

		public int Cbx_AktiveMandanten { get; set; }

		public bool Opt_Automatik_Mandanten_Alle { get; set; }

		public bool Opt_Automatik_Mandanten_Auswahl { get; set; }

		public int MandantNummer { get; set; }

		#endregion

		#region Kon­struk­to­ren

		/// <summary>
		/// Leaves every member at its initializer value, or at the type default where there is
		/// none.
		/// </summary>
		public Faktoren()
		{
			// Nothing to do
		}

		/// <summary>
		/// Strings, numbers, bools and dates are copied as values. ListMandant_VonBis becomes the
		/// same list object, so adding to it through one instance shows in the other. A null
		/// argument throws NullReferenceException on the first access.
		/// </summary>
		public Faktoren(Faktoren existingfaktoren)
		{
			ListMandant_VonBis = existingfaktoren.ListMandant_VonBis;
			AddisonUser = existingfaktoren.AddisonUser;
			AddisonPassword = existingfaktoren.AddisonPassword;
			SqlUser = existingfaktoren.SqlUser;
			SqlPassword = existingfaktoren.SqlPassword;
			SqlServer = existingfaktoren.SqlServer;
			SqlDbo = existingfaktoren.SqlDbo;
			ProfileFile = existingfaktoren.ProfileFile;
			AnzahlVorjahre = existingfaktoren.AnzahlVorjahre;
			AlterWjMax = existingfaktoren.AlterWjMax;
			AnzahlVorjahre_Ausgezifferte = existingfaktoren.AnzahlVorjahre_Ausgezifferte;
			OrgId = existingfaktoren.OrgId;
			OrgIdName = existingfaktoren.OrgIdName;
			Lohn_AnzahlVorjahre = existingfaktoren.Lohn_AnzahlVorjahre;
			Lohn_JuengstesJahr = existingfaktoren.Lohn_JuengstesJahr;
			AddisonDB_Beschreibung = existingfaktoren.AddisonDB_Beschreibung;
			AddisonDB_LfdNummer = existingfaktoren.AddisonDB_LfdNummer;
			AddisonDB_Ordner = existingfaktoren.AddisonDB_Ordner;
			AddisonDB_ToMainSection = existingfaktoren.AddisonDB_ToMainSection;
			AddisonDB_MultiDB = existingfaktoren.AddisonDB_MultiDB;
			AddisonDB_DataPath = existingfaktoren.AddisonDB_DataPath;
			AddisonDB_AccessPath = existingfaktoren.AddisonDB_AccessPath;
			AddisonDB_ServerPath = existingfaktoren.AddisonDB_ServerPath;
			AddisonDB_Server = existingfaktoren.AddisonDB_Server;
			Path_AddisonData = existingfaktoren.Path_AddisonData;
			Path_PowerBI_Data = existingfaktoren.Path_PowerBI_Data;
			Path_Logfile = existingfaktoren.Path_Logfile;
			Path_DaltetecLohn_Data = existingfaktoren.Path_DaltetecLohn_Data;
			BatchSizeValueDelete = existingfaktoren.BatchSizeValueDelete;
			BatchSizeValueInsert = existingfaktoren.BatchSizeValueInsert;
			TimeoutDelete = existingfaktoren.TimeoutDelete;
			TimeoutInsert = existingfaktoren.TimeoutInsert;
			TimeoutShrink = existingfaktoren.TimeoutShrink;
			TimeoutBatchSize = existingfaktoren.TimeoutBatchSize;
			TimeoutConnect = existingfaktoren.TimeoutConnect;
			BatchSizeAktiviert = existingfaktoren.BatchSizeAktiviert;
			MandantGuid = existingfaktoren.MandantGuid;
			Chk_dbo_ACube_2024 = existingfaktoren.Chk_dbo_ACube_2024;
			BuKrSaldenliste = existingfaktoren.BuKrSaldenliste;
			Projekt_Fibu = existingfaktoren.Projekt_Fibu;
			Projekt_Lohn = existingfaktoren.Projekt_Lohn;
			Projekt_Controlling = existingfaktoren.Projekt_Controlling;
			Projekt_ZMIS = existingfaktoren.Projekt_ZMIS;
			Projekt_Kanzlei = existingfaktoren.Projekt_Kanzlei;
			Chk_Auto_Mandant = existingfaktoren.Chk_Auto_Mandant;
			Chk_Auto_Debitoren = existingfaktoren.Chk_Auto_Debitoren;
			Chk_Auto_Kreditoren = existingfaktoren.Chk_Auto_Kreditoren;
			Chk_Auto_Sachkonten = existingfaktoren.Chk_Auto_Sachkonten;
			Chk_Auto_Unterkonten = existingfaktoren.Chk_Auto_Unterkonten;
			Chk_Auto_Kost1 = existingfaktoren.Chk_Auto_Kost1;
			Chk_Kost1_Bewegungen = existingfaktoren.Chk_Kost1_Bewegungen;
			Chk_Auto_Kost2 = existingfaktoren.Chk_Auto_Kost2;
			Chk_Kost2_Bewegungen = existingfaktoren.Chk_Kost2_Bewegungen;
			Chk_Auto_Personal = existingfaktoren.Chk_Auto_Personal;
			Chk_Lohn_Krankenkassen = existingfaktoren.Chk_Lohn_Krankenkassen;
			Chk_Lohn_Lohnarten = existingfaktoren.Chk_Lohn_Lohnarten;
			Chk_Lohn_Lohnbewegung = existingfaktoren.Chk_Lohn_Lohnbewegung;
			Chk_Lohn_Lohnkonten = existingfaktoren.Chk_Lohn_Lohnkonten;
			Chk_Lohn_LohnStatus = existingfaktoren.Chk_Lohn_LohnStatus;
			Chk_Lohn_Dls = existingfaktoren.Chk_Lohn_Dls;
			Chk_Auto_SslZkd = existingfaktoren.Chk_Auto_SslZkd;
			Chk_Auto_Kblatt_Debitoren = existingfaktoren.Chk_Auto_Kblatt_Debitoren;
			Chk_Auto_Kblatt_Kreditoren = existingfaktoren.Chk_Auto_Kblatt_Kreditoren;
			Chk_Auto_Kblatt_Sachkonten = existingfaktoren.Chk_Auto_Kblatt_Sachkonten;
			Chk_Auto_Salden_Debitoren = existingfaktoren.Chk_Auto_Salden_Debitoren;
			Chk_Auto_Salden_Kreditoren = existingfaktoren.Chk_Auto_Salden_Kreditoren;
			Chk_Auto_Salden_Sachkonten = existingfaktoren.Chk_Auto_Salden_Sachkonten;
			Chk_Auto_Op_Debitoren = existingfaktoren.Chk_Auto_Op_Debitoren;
			Chk_Auto_Op_Kreditoren = existingfaktoren.Chk_Auto_Op_Kreditoren;
			Chk_Auto_Ausgez_Debitoren = existingfaktoren.Chk_Auto_Ausgez_Debitoren;
			Chk_Auto_Ausgez_Kreditoren = existingfaktoren.Chk_Auto_Ausgez_Kreditoren;
			Chk_Auto_Kanzlei = existingfaktoren.Chk_Auto_Kanzlei;
			Chk_BilanzGuv = existingfaktoren.Chk_BilanzGuv;
			Chk_DALTETEC_Lohn = existingfaktoren.Chk_DALTETEC_Lohn;
			Chk_Tax_Elster = existingfaktoren.Chk_Tax_Elster;
			Opt_Automatik_Mandanten_Alle = existingfaktoren.Opt_Automatik_Mandanten_Alle;
			Opt_Automatik_Mandanten_Auswahl = existingfaktoren.Opt_Automatik_Mandanten_Auswahl;
			Cbx_Expandieren = existingfaktoren.Cbx_Expandieren;
			Cbx_Kostaufteilung = existingfaktoren.Cbx_Kostaufteilung;
			Cbx_Sql_Aktualisieren = existingfaktoren.Cbx_Sql_Aktualisieren;
			Cbx_AktiveMandanten = existingfaktoren.Cbx_AktiveMandanten;
			MandantNummer = existingfaktoren.MandantNummer;
			JahrVon = existingfaktoren.JahrVon;
			JahrBis = existingfaktoren.JahrBis;
		}

		#endregion

		#region Metho­den

		/// <summary>
		/// Returns one string array for each line that yields fields. The converted file's path is
		/// built by inserting "-konvertiert" before the last dot, so C:\daten\export.csv becomes
		/// C:\daten\export-konvertiert.csv. A path with no dot makes LastIndexOf return -1, and
		/// Insert then throws ArgumentOutOfRangeException. The converted file is left on disk after
		/// reading.
		/// </summary>
		public static List<string[]> PrepareData(string path, string[] delimiters, Encoding encoding)
		{
			var path_new = path.Insert(path.LastIndexOf('.'), "-konvertiert");

			// The pairs map \r\n to itself and \r and \n on their own to nothing, and they drop „
			// and “. How overlapping pairs are applied is decided inside TextPreparation.
			var tp = new TextPreparation();
			tp.AddReplacement("\r\n", "\r\n");
			tp.AddReplacement("\r", "");
			tp.AddReplacement("\n", "");
			tp.AddReplacement("„", "");
			tp.AddReplacement("“", "");
			// The converted file must exist before the StreamReader below opens path_new.
			tp.Replace(path, path_new, encoding);

			List<string[]> allData = new List<string[]>();
			// ReadLine splits at \r, \n or \r\n, so each line of the converted file is parsed on
			// its own, and a quoted field cannot span two lines.
			using (StreamReader sr = new StreamReader(path_new, encoding))
			{
				while (!sr.EndOfStream)
				{
					string row = sr.ReadLine();
					string[] fields = null;

					// The first attempt honours double-quoted fields. With delimiter ; the line
					// a;"b;c";d gives a, b;c and d.
					try
					{
						using (StringReader sr2 = new StringReader(row))
						{
							using (Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr2)
							{
								Delimiters = delimiters,
								TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
								HasFieldsEnclosedInQuotes = true
							})
							{
								fields = tfp.ReadFields();
								tfp.Dispose();
							}
							sr2.Dispose();
						}
					}
					catch (Exception)
					{
						// Reached when quoted parsing throws, for example on a;"b;c with its
						// unclosed quote. The line is parsed again with quotes as ordinary
						// characters, giving a, "b and c. An exception from this second attempt is
						// not caught and ends the whole read.
						using (StringReader sr2 = new StringReader(row))
						{
							using (Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr2)
							{
								Delimiters = delimiters,
								TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
								HasFieldsEnclosedInQuotes = false
							})
							{
								fields = tfp.ReadFields();
								tfp.Dispose();
							}
							sr2.Dispose();
						}
					}

					// ReadFields returns null for a blank line, and that line is skipped, so
					// allData can hold fewer rows than the file has lines.
					if (fields != null)
					{
						allData.Add(fields);
					}
				}
			}
			return allData;
		}

		/// <summary>
		/// Works like PrepareData except for the line break pairs: \n is mapped to \r\n instead of
		/// being removed, and \r has no pair of its own. Path building, parsing, fallback and
		/// skipping of blank lines are the same.
		/// </summary>
		public static List<string[]> PrepareData_LF(string path, string[] delimiters, Encoding encoding)
		{
			var path_new = path.Insert(path.LastIndexOf('.'), "-konvertiert");
			var tp = new TextPreparation();
			tp.AddReplacement("\r\n", "\r\n");
			tp.AddReplacement("\n", "\r\n");
			tp.AddReplacement("„", "");
			tp.AddReplacement("“", "");
			// The converted file at path_new must be written before the reader below opens it.
			tp.Replace(path, path_new, encoding);

			List<string[]> allData = new List<string[]>();
			using (StreamReader sr = new StreamReader(path_new, encoding))
			{
				while (!sr.EndOfStream)
				{
					string row = sr.ReadLine();
					string[] fields = null;

					try
					{
						using (StringReader sr2 = new StringReader(row))
						{
							using (Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr2)
							{
								Delimiters = delimiters,
								TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
								HasFieldsEnclosedInQuotes = true
							})
							{
								fields = tfp.ReadFields();
								tfp.Dispose();
							}
							sr2.Dispose();
						}
					}
					catch (Exception)
					{
						// The same fallback as in PrepareData: the line is reparsed with quotes
						// taken literally, and a second failure is not caught.
						using (StringReader sr2 = new StringReader(row))
						{
							using (Microsoft.VisualBasic.FileIO.TextFieldParser tfp = new Microsoft.VisualBasic.FileIO.TextFieldParser(sr2)
							{
								Delimiters = delimiters,
								TextFieldType = Microsoft.VisualBasic.FileIO.FieldType.Delimited,
								HasFieldsEnclosedInQuotes = false
							})
							{
								fields = tfp.ReadFields();
								tfp.Dispose();
							}
							sr2.Dispose();
						}
					}

					// Blank lines come back as null from ReadFields and are left out.
					if (fields != null)
					{
						allData.Add(fields);
					}
				}
			}
			return allData;
		}
		#endregion

	}
}
