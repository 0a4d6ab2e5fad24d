/*
 * Detects and imports a CSV export whose column layout is described by an index.xml, turning its
 * client, address, debtor, creditor, ledger account and booking files into the converter's import
 * lists. CanConvert and SetControls decide whether the export and the provider name apply.
 * MandantenstammAusWirtschaftsjahr builds client records from mandantinfo.csv, and DatenEinlesen
 * runs the actual import. DatenEinlesen finds the CSV files and lets DatenfelderErmitteln map
 * column names to positions, then reads addresses, debtors, creditors, ledger accounts and
 * bookings in that order. Every reader depends on the mapping step, and the debtor and creditor
 * readers use the addresses that the address step stored on the instance.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using Microsoft.VisualBasic.FileIO;
using TelroVo.Toolbox.Common.Ausgabe;
using TelroVo.Toolbox.Common.Parameter;

namespace TelroVo.Toolbox.Datenkonverter.ThirdPartyProviders
{
/// <summary>
/// Holds the provider's fixed option values and the state shared between import steps. DictAdressen
/// is rebuilt only when adressen.csv is found. Otherwise it keeps what it held before, or stays
/// null on a fresh instance, and the personal account readers then add no addresses.
/// </summary>
public class Datac :  IThirdPartyProvider
{
#region Parameters
/// <summary>
/// Maps column names to CSV positions for adressen.csv. DatenfelderErmitteln fills it from
/// index.xml, and only Adressen reads it. The positions for the other files are kept on the import
/// object instead.
/// </summary>
public Dictionary<string, int> DictAdressenIndexXml { get; set; }
/// <summary>
/// Address records keyed by the normalised old account number, so a debtor or creditor row with old
/// account "010000" finds the address stored under "10000".
/// </summary>
public Dictionary<string, Personenkonto> DictAdressen { get; set; }
/// <summary>
/// The Windows-1252 code page is used for mandantinfo.csv and passed to every PrepareData call.
/// Umlauts in the export are read with this code page unless the property is changed before
/// reading.
/// </summary>
public Encoding encoding { get; set; }=Encoding.GetEncoding(1252);

/// <summary>
/// Returned as a fixed string. The booking reader of this class is Buchungen_BSL4.
/// </summary>
public string Aufbereitungsart { get { return "BSL 4"; } }

public bool Automatically { get; set; }

public bool cbx_Aufbereitung_Enabled { get; set; }

public bool Buchungskreisverwaltung { get; set; }
public bool Controlling_Verwaltung { get { return false; } }
public bool Steuerschluessel_Verwaltung { get { return false; } }

/// <summary>
/// The chk_* Enabled and Checked pairs are constants. Ledger accounts, bookings, debtors, creditors
/// and the general ledger are both enabled and checked. Asset accounting, open item lists and
/// balance lists are neither.
/// </summary>
public bool chk_Anlagenbuchhaltung_Enabled { get { return false; } }

public bool chk_Anlagenbuchhaltung_Checked { get { return false; } }


public bool chk_Buchungen_Enabled { get { return true; } }

public bool chk_Buchungen_Checked { get { return true; } }

public bool chk_Debitoren_Enabled { get { return true; } }

public bool chk_Debitoren_Checked { get { return true; } }

public bool chk_Finanzbuchhaltung_Enabled { get { return true; } }

public bool chk_Finanzbuchhaltung_Checked { get { return true; } }

public bool chk_Kreditoren_Enabled { get { return true; } }

public bool chk_Kreditoren_Checked { get { return true; } }

/// <summary>
/// The client option is the only pair that is checked but not enabled.
/// </summary>
public bool chk_Mandant_Enabled { get { return false; } }

public bool chk_Mandant_Checked { get { return true; } }

public bool chk_OpListen_Enabled { get { return false; } }

public bool chk_OpListen_Checked { get { return false; } }

public bool chk_Sachkonten_Enabled { get { return true; } }

public bool chk_Sachkonten_Checked { get { return true; } }

public bool chk_SaldenListen_Enabled { get { return false; } }

public bool chk_SaldenListen_Checked { get { return false; } }

/// <summary>
/// Document processing, free fields, standard account skipping and all prefix options are fixed
/// off, and both prefix values are 0.
/// </summary>
public bool Dokumente_Aufbereiten { get { return false; } }

public bool FreieFelder { get { return false; } }

public bool skipKonten_Standard { get { return false; } }

public bool Praefix_Freischalten { get { return false; } }

public bool Praefix_Chk_Ersetzen_Checked { get { return false; } }

public bool Praefix_Chk_Voranstellen_Checked { get { return false; } }

public bool Praefix_Chk_Ersetzen_Enabled { get { return false; } }

public bool Praefix_Chk_Voranstellen_Enabled { get { return false; } }

public int Praefix_Txt_Debitoren_Value { get { return 0; } }

public int Praefix_Txt_Kreditoren_Value { get { return 0; } }

/// <summary>
/// With object's default ToString this is the full type name. Callers in this class split it at '.'
/// and keep the last part, "Datac", as the provider name.
/// </summary>
public string NameDerKlasse { get { return this.ToString(); } }
#endregion

#region public
/// <summary>
/// Accepts the export only when all four files are present, compared by file name without regard to
/// case.
/// </summary>
public bool CanConvert(IEnumerable<string> FremdanbieterInfos) 
{
      // The search names are kept lower case because each file name is lowered before the
      // comparison, so "Buchungen.CSV" also matches.
      string sachstammNameSuche="sachkto.csv";
      string buchungenNameSuche="buchungen.csv";
      string mandantInfoNameSuche="mandantinfo.csv";
      string IndexNameSuche="index.xml";

      bool sachstammOk=false;
      bool buchungenOk=false;
      bool mandantInfoOk=false;
      bool indexOk=false;

     // Every path is tested against all four names. Repeated paths are harmless, and an empty
     // sequence leaves all four flags false.
     foreach (string FremdanbieterInfo in FremdanbieterInfos)
      {
          // Only the file name counts, so the four files may sit in different folders and still be
          // accepted.
          FileInfo dateininfo=new FileInfo(FremdanbieterInfo);

          if(dateininfo.Name.ToLower().Equals(buchungenNameSuche))
          {
          buchungenOk=true;
          }

          if(dateininfo.Name.ToLower().Equals(sachstammNameSuche))
          {
          sachstammOk=true;
          }

          if(dateininfo.Name.ToLower().Equals(mandantInfoNameSuche))
          {
          mandantInfoOk=true;
          }

          if(dateininfo.Name.ToLower().Equals(IndexNameSuche))
          {
          indexOk=true;
          }

      }
        // Example: with sachkto.csv, buchungen.csv and index.xml but no mandantinfo.csv, the
        // result is false. The non-short-circuit & gives the same result as && would here.
        return buchungenOk&sachstammOk&mandantInfoOk&indexOk;
}
    
public List<string> EmbeddedProvider()
    {
    // A fresh one-element list is built on every call, and SetControls compares against it.
    List<string> ProviderList= new List<string>{"Datac"};
    return ProviderList;
    }

public bool SetControls(string ProviderName)
    {
        // True only when ProviderName equals a listed name exactly, including case, so "datac"
        // gives false.
        bool SetControls=false;
        EmbeddedProvider();
        foreach (string Provider in EmbeddedProvider())
        {
            if(ProviderName==Provider)
            {
            SetControls=true;
            break;
            }
        }
        return SetControls;
    }
    
/// <summary>
/// In manual mode, the export is checked before anything is read. A second index.xml below
/// PathZeitraum means several years, and a single empty client is returned.
/// </summary>
public List<Mandantenstamm> MandantenstammAusWirtschaftsjahr(string ProviderName, string PathZeitraum, string ErkennungArt, Faktoren faktoren)
    {
        // Analyse runs the manual check and reports its outcome through ErrorResult.
        Analyse analyse=new Analyse();
        List<Mandantenstamm> liste_mandant = new List<Mandantenstamm>();
        // This instance first carries the outcome of the check in Result. The parsing loop later
        // replaces it with one new instance per line.
        Mandantenstamm mandant = new Mandantenstamm ();

                // Only the exact value "manuell" runs the check. Any other value, including null,
                // treats the export as valid.
                if(ErkennungArt=="manuell")
                    { analyse.FremdanbieterCheckManuell(ProviderName,PathZeitraum, mandant); }
                else
                    { mandant.Result=true;}

        if(mandant.Result==false)
        {
            // When the check failed and ErrorResult gives "OK", a single entry with an empty
            // client number is returned. Any other answer leaves the if, and the method returns an
            // empty list.
            if(analyse.ErrorResult(ProviderName).ToString()=="OK")
            {
            mandant.Mandantennummer=string.Empty;
            liste_mandant.Add(mandant);  
            return liste_mandant;
            }
        }
        else
        {
            //Analyse Mandantennummer
            
                             List<String> allIndex = new List<string>();
          // Counts the index.xml files in all subfolders. With none, reading still goes on. With
          // exactly one, mandantinfo.csv is parsed normally.
          allIndex = Directory.EnumerateFiles(PathZeitraum,"index.xml".ToLower(),System.IO.SearchOption.AllDirectories).ToList();
         
            if(allIndex.Count>1)
            {
            mandant.Error_AnzahlJahre_Result(allIndex.Count,this.NameDerKlasse.Split('.').Last()).ToString();
            allIndex.Clear();
                mandant.Mandantennummer=string.Empty;
                mandant.Result=false;
                liste_mandant.Add(mandant);  
                return liste_mandant;
            }
        
        try
        {
            // Every mandantinfo.csv found below PathZeitraum is read. Each line of each file
            // becomes one client entry, and no line is treated as a header.
            foreach (var files in Directory.EnumerateFiles(PathZeitraum, "mandantinfo.csv",System.IO.SearchOption.AllDirectories))
            {
                FileInfo dateininfo = new FileInfo(files);
                dateininfo.Name.ToLower();
                // The full path is needed because File.ReadAllLines is given this path together
                // with the class's encoding.
                string filepath=dateininfo.FullName;
                
                 List <string> line_list= new List<string>();

                // An exception anywhere in a file, such as a line with fewer than eighteen fields,
                // shows a message and ends that file. Clients from earlier lines stay in the list,
                // and the next file is read.
                try
                {
                // Each line is parsed on its own: first with quoted fields, then, if that throws,
                // again without quote handling.
                line_list= File.ReadAllLines(filepath,encoding).ToList();

                for (int i = 0; i <=line_list.Count-1; i++)
                    {
                        // Starts as an empty array, which one of the two parse attempts replaces.
                        var fields =new string[]{};
                        
                        try
                            {
                            // TextFieldParser reads just this one line, split at ';'. An
                            // unbalanced quote makes ReadFields throw, which sends the line to the
                            // retry below.
                            var reader = new StringReader(line_list[i]);
                            var parser = new TextFieldParser(reader);
                            parser.Delimiters = new string[]{";"};
                            parser.TextFieldType = FieldType.Delimited;
                            parser.HasFieldsEnclosedInQuotes=true;
                            fields = parser.ReadFields();
                                parser.Dispose();
                                reader.Dispose();
                                reader=null;        
                            }
                        catch (Exception)
                        {
                            // The retry treats quotes as ordinary characters. Any quotes it leaves
                            // in the fields are stripped by the Replace calls below.
                            var reader = new StringReader(line_list[i]);
                            var parser = new TextFieldParser(reader);
                            parser.Delimiters = new string[]{";"};
                            parser.TextFieldType = FieldType.Delimited;
                            parser.HasFieldsEnclosedInQuotes=false;
                            fields = parser.ReadFields();
                                parser.Dispose();
                                reader.Dispose();
                                reader=null; 
                        }

                        // A new instance per line keeps the list entries independent of each
                        // other.
                        mandant = new Mandantenstamm ();
                        // mandantinfo.csv is read by fixed position: 0 number, 1 name, 2 short
                        // name, 4–6 address, 9–10 phone and fax, 12 chart, 13–14 fiscal year,
                        // 16–17 account lengths.
                        mandant.Mandantennummer=fields[0].Replace("\"","");
                        mandant.Name1=fields[1].Replace("\"","");
                        mandant.Kurzbezeichnung=fields[2].Replace("\"","");
                        mandant.Strasse=fields[4].Replace("\"","");
                        mandant.Plz=fields[5].Replace("\"","");
                        mandant.Ort=fields[6].Replace("\"","");
                        mandant.Telefon1=fields[9].Replace("\"","");
                        mandant.Fax=fields[10].Replace("\"","");

                        int allgemein;
                        // A chart value such as "SKR03" becomes "3" after removing "SKR" and
                        // parsing. A non-numeric value leaves both SKR fields empty.
                        if(Int32.TryParse(fields[12].Replace("\"","").Replace("SKR",""),out allgemein))
                            { mandant.SKR=allgemein.ToString();
                            // SkrArt is set together with SKR, so the two are either both filled
                            // or both empty.
                            mandant.SkrArt="angeliefert";}
                        else
                            { mandant.SKR=string.Empty;
                            mandant.SkrArt=string.Empty;}
                            
                            // The lengths are copied as text without a numeric check. An empty
                            // field gives an empty length that is still marked "angeliefert"
                            // below.
                            mandant.LaengeSachkonten=fields[16].Replace("\"","");
                        mandant.LaengePersonenkonten=fields[17].Replace("\"","");

                        mandant.Art_Laenge_Sachkonten="angeliefert";
                        mandant.Art_Laenge_Personenkonten="angeliefert";
                        mandant.Art_Laenge_Debitoren="angeliefert";
                        mandant.Art_Laenge_Kreditoren="angeliefert";

                        //Wj Beginntag+Monat+Jahr
                        try
                        {
						// Fiscal year dates are DDMMYYYY. The start is always set to the first of
						// its month, while the end keeps its day, for example "15012023" gives
						// "01.01.2023".
						string wjBeginn=(fields[13].Replace("\"",""));
						// Substring throws when the start date has fewer than eight characters,
						// which sends the line to the catch below.
						mandant.WjBeginnTag=wjBeginn.Substring(0,2);
                        mandant.WjBeginnMonat=wjBeginn.Substring(2,2);
                        mandant.WjBeginnJahr=wjBeginn.Substring(4,4);
                        mandant.WjBeginn="01."+mandant.WjBeginnMonat+"."+mandant.WjBeginnJahr;
                        
						//Wj Endetag+Monat+Jahr
                        string wjEnde=(fields[14].Replace("\"",""));
						// The end date keeps its own day, so "30062023" gives "30.06.2023". Jahr
						// is set after both dates and takes the start year, so a fiscal year from
						// "01072022" to "30062023" gets Jahr "2022".
						mandant.WjEndeTag=wjEnde.Substring(0,2);
                        mandant.WjEndeMonat=wjEnde.Substring(2,2);
                        mandant.WjEndeJahr=wjEnde.Substring(4,4);
                        mandant.WjEnde=mandant.WjEndeTag+"."+mandant.WjEndeMonat+"."+mandant.WjEndeJahr;
                        
                        //Jahreszahl
                        mandant.Jahr=mandant.WjBeginnJahr;
                        }
                        catch (Exception)
                        {
                        // A failure in either date clears all eight date fields, including those
                        // already filled from a valid start date. Jahr is set only when both dates
                        // succeed, so it stays unset here.
                        mandant.WjBeginnTag=string.Empty;
                        mandant.WjBeginnMonat=string.Empty;
                        mandant.WjBeginnJahr=string.Empty;
                        mandant.WjBeginn=string.Empty;
                        mandant.WjEndeTag=string.Empty;
                        mandant.WjEndeMonat=string.Empty;
                        mandant.WjEndeJahr=string.Empty;
                        mandant.WjEnde=string.Empty;
                        }

                        // The folder that holds mandantinfo.csv is kept as the location of the
                        // original data.
                        mandant.PathOriginalFibu=dateininfo.DirectoryName;
                        // Provider takes the last part of the type name, "Datac".
                        mandant.Provider= this.NameDerKlasse.Split('.').Last();
                        // Result is true for every line that got this far, even when its dates
                        // were cleared.
                        mandant.Result=true;
                        liste_mandant.Add(mandant);  
                    }
                }
                catch (Exception error)
                {
                // Errors within one file are shown, and the loop moves on to the next
                // mandantinfo.csv.
                MessageBox.Show(error.Message,"Hinweis Import Zeitraumdaten",MessageBoxButtons.OK,MessageBoxIcon.Hand);  
                }
            }
        }
        catch (Exception error)
        {
            // Errors outside a single file, such as during the directory search, are shown here,
            // and no further files are read.
            MessageBox.Show(error.Message,"Hinweis Mandantenstamm",MessageBoxButtons.OK,MessageBoxIcon.Asterisk);
        }

        //MandantenDatafe vorhanden
        List<String> allMandstammServer = new List<string>();
        // dtb_mandant2.csv is searched for in all subfolders of PathZeitraum.
        allMandstammServer = Directory.EnumerateFiles(PathZeitraum,"dtb_mandant2.csv",System.IO.SearchOption.AllDirectories).ToList();

		// A stored client master file overrides the last client read, which is the value in
		// mandant after the loop.
		if(allMandstammServer.Count > 0)
		{
        // When no line was parsed, mandant is still the instance that carried the check result,
        // and that instance is not in the returned list.
        mandant.MandantenstammGespeichert(mandant, allMandstammServer);    
		}

        }
    // Returns one entry per parsed line, which may mean none.
    return liste_mandant;
    }

public void DatenEinlesen(ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, Kontenrahmen kontenrahmen_Neu)
    {
        // The import runs in a fixed order: find the files, build the column mappings, then read
        // addresses, debtors, creditors, ledger accounts and bookings. Addresses must come before
        // debtors and creditors, because those readers copy street, postcode, town and country
        // from DictAdressen.
        FileInfo dateininfo;

        // An empty path means the matching step is skipped. A path stays empty when its file is
        // missing or its checkbox in faktoren is off. adressen.csv has no checkbox and is read
        // whenever it is found.
        string PathSachkonten=string.Empty;
        string PathAdressen=string.Empty;
        string PathDebitoren=string.Empty;
        string PathKreditoren=string.Empty;
        string PathBuchungen=string.Empty;

       //Dateien suchen
       foreach (var files in Directory.EnumerateFiles(faktoren.Path_Import, "*.csv",System.IO.SearchOption.AllDirectories))
            {
            // Files are matched by Contains on the lowered name, so a name like
            // "old_buchungen.csv" also matches. When several files match one kind, the last one
            // enumerated wins.
            dateininfo=new FileInfo(files);
            string datei=dateininfo.Name.ToLower();
            //Sachkonten
            if(datei.Contains("sachkto.csv"))
                {
                    // With the checkbox off the path stays empty. The else-if chain still stops
                    // here, so the file is not tested against the later names.
                    if(faktoren.Chk_Sachkonten)
                    PathSachkonten=dateininfo.FullName;
                }
            //Adressen
            else if(datei.Contains("adressen.csv"))
                {PathAdressen=dateininfo.FullName;}
            //Debitoren
            else if(datei.Contains("debitor.csv"))
                {
                    if(faktoren.Chk_Debitoren)
                    PathDebitoren=dateininfo.FullName;
                }
            //Kreditoren
            else if(datei.Contains("kreditor.csv"))
                {
                    if(faktoren.Chk_Kreditoren)
                    PathKreditoren=dateininfo.FullName;
                }
            //Buchungen
            else if(datei.Contains("buchungen.csv"))
                { 
                    if(faktoren.Chk_Buchungen)
                    PathBuchungen=dateininfo.FullName;
                }
            }
            //Datenkränze
            

            DatenfelderErmitteln(thirdPartyProvidersImport, faktoren);
        
            //1. Personenkonten
            //Adressen
            if(!string.IsNullOrEmpty(PathAdressen))
                {Adressen(PathAdressen, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);}
            //Debitoren
            if(!string.IsNullOrEmpty(PathDebitoren))
                {Debitoren(PathDebitoren, faktoren, kontenrahmen_Alt,thirdPartyProvidersImport);}
            //Kreditoren
            if(!string.IsNullOrEmpty(PathKreditoren))
                {Kreditoren(PathKreditoren, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);}
                
            //2. Sachkonten
            if(!string.IsNullOrEmpty(PathSachkonten))
                {Sachkonten(PathSachkonten, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);}

            //3. Buchunken
            //Bewegungsdaten+EB
          if(!string.IsNullOrEmpty(PathBuchungen))
                {Buchungen_BSL4(PathBuchungen, faktoren, kontenrahmen_Alt, thirdPartyProvidersImport);}
            
            
    }
#endregion

#region private

/// <summary>
/// Maps column names to positions for each CSV, in the order of the VariableLength children in
/// index.xml. It reads the index.xml that sits next to the first buchungen.csv found.
/// </summary>
private void DatenfelderErmitteln (ThirdPartyProvidersImport thirdPartyProvidersImport, Faktoren faktoren)
    {
        // All five mappings start empty on each call. If index.xml is missing or unreadable they
        // stay empty, and every reader then skips all its rows because the KONTO or KONTO_S lookup
        // fails.
        thirdPartyProvidersImport.Dict_Sachkonten = new Dictionary<string, int>();
        thirdPartyProvidersImport.Dict_Debitoren= new Dictionary<string, int>();
        thirdPartyProvidersImport.Dict_Kreditoren = new Dictionary<string, int>();
        thirdPartyProvidersImport.Dict_Buchungen = new Dictionary<string, int>();
        DictAdressenIndexXml = new Dictionary<string, int>();

        string IndexNameSuche="index.xml";

        List<String> allBuchungen = new List<string>();
        // Unlike DatenEinlesen, this search needs the exact file name buchungen.csv. An export
        // whose booking file merely contains that name gets no mappings.
        allBuchungen = Directory.EnumerateFiles(faktoren.Path_Import,"buchungen.csv".ToLower(),System.IO.SearchOption.AllDirectories).ToList();

        // Without any buchungen.csv nothing is mapped, and no message is shown.
        if(allBuchungen.Count>0)
        {                      
        // DirectoryInfo on the file path followed by Parent gives the folder that holds
        // buchungen.csv. index.xml is expected in that same folder.
        DirectoryInfo aDir = new DirectoryInfo(allBuchungen.First());
        aDir=aDir.Parent;

            if (File.Exists(Path.Combine(aDir.FullName,IndexNameSuche)))
            {
                XmlDocument fileContent = new XmlDocument();
                // External entities and DTDs are not resolved while loading index.xml.
                fileContent.XmlResolver = null;
                
                try
                {
                   fileContent.Load(Path.Combine(aDir.FullName,IndexNameSuche));
                   
                    // A table applies to a CSV when its URL contains that file name. Child nodes
                    // without a Name are skipped without taking up an index.
                    foreach (XmlNode node in fileContent.DocumentElement.SelectNodes(@"//Media//Table"))
                    {
                        // Each Table is tested against all five file names separately, so a URL
                        // containing two of them fills both mappings.
                        if ((node.SelectSingleNode(@"URL").InnerText ?? "").ToLower().Contains("sachkto.csv"))
                        {
                            // A table without VariableLength gives null here. The foreach then
                            // throws, and the catch moves on to the next table.
                            var xmlNodesSachkonten = node.SelectSingleNode(@"VariableLength");
                            try
                            {
                                // index counts only children that have a Name, so it stays equal
                                // to the field position in the CSV row. Example: children KONTO,
                                // one without a Name, and NAME give KONTO 0 and NAME 1.
                                int index=0;
                                foreach (XmlNode xmlNodeSachkonten in xmlNodesSachkonten.ChildNodes)
                                {
                                    Datenfeld datenfeld = new Datenfeld();
                                    try
                                    {
                                        // For a child without a Name element, SelectSingleNode
                                        // returns null. Reading InnerText then throws, so index is
                                        // not advanced.
                                        datenfeld.Feld=xmlNodeSachkonten.SelectSingleNode(@"Name").InnerText;
                                    }
                                    catch (Exception)                                    {
                                        continue;
                                    }
                                    // A repeated column name throws. The remaining columns of that
                                    // table are then dropped, while the entries already added
                                    // stay.
                                    thirdPartyProvidersImport.Dict_Sachkonten.Add(datenfeld.Feld,index);
                                    index+=1;
                                }
                            }
                            catch (Exception)
                            {
                                // continue moves on to the next Table node. The entries this table
                                // added before the failure are kept.
                                continue;
                            }
                        }

                        //Adressen Index
                        if ((node.SelectSingleNode(@"URL").InnerText ?? "").ToLower().Contains("adressen.csv"))
                        {
                            // The address table fills this instance's DictAdressenIndexXml rather
                            // than a dictionary on the import object.
                            var xmlNodesAdressen = node.SelectSingleNode(@"VariableLength");
                            try
                            {
                                int index=0;
                                foreach (XmlNode xmlNodeAdressen in xmlNodesAdressen.ChildNodes)
                                {
                                    Datenfeld datenfeld = new Datenfeld();
                                    try
                                    {
                                        datenfeld.Feld=xmlNodeAdressen.SelectSingleNode(@"Name").InnerText;
                                    }
                                    catch (Exception)                                    {
                                        continue;
                                    }
                                    DictAdressenIndexXml.Add(datenfeld.Feld,index);
                                    index+=1;
                                }
                            }
                            catch (Exception)
                            {
                                continue;
                            }
                        }

                       //Debitoren
                        if ((node.SelectSingleNode(@"URL").InnerText ?? "").ToLower().Contains("debitor.csv"))
                        {
                            var xmlNodesDebitoren = node.SelectSingleNode(@"VariableLength");
                            try
                            {
                                int index=0;
                                foreach (XmlNode xmlNodeDebitoren in xmlNodesDebitoren.ChildNodes)
                                {
                                    Datenfeld datenfeld = new Datenfeld();
                                    try
                                    {
                                        datenfeld.Feld=xmlNodeDebitoren.SelectSingleNode(@"Name").InnerText;
                                    }
                                    catch (Exception)                                    {
                                        continue;
                                    }
                                    thirdPartyProvidersImport.Dict_Debitoren.Add(datenfeld.Feld,index);
                                    index+=1;
                                }
                            }
                            catch (Exception)
                            {
                                continue;
                            }
                        }

                       //Kreditoren
                        if ((node.SelectSingleNode(@"URL").InnerText ?? "").ToLower().Contains("kreditor.csv"))
                        {
                            var xmlNodesKreditoren = node.SelectSingleNode(@"VariableLength");
                            try
                            {
                                int index=0;
                                foreach (XmlNode xmlNodeKreditoren in xmlNodesKreditoren.ChildNodes)
                                {
                                    Datenfeld datenfeld = new Datenfeld();
                                    try
                                    {
                                        datenfeld.Feld=xmlNodeKreditoren.SelectSingleNode(@"Name").InnerText;
                                    }
                                    catch (Exception)                                    {
                                        continue;
                                    }
                                    thirdPartyProvidersImport.Dict_Kreditoren.Add(datenfeld.Feld,index);
                                    index+=1;
                                }
                            }
                            catch (Exception)
                            {
                                continue;
                            }
                        }

                        //Buchungen
                        if ((node.SelectSingleNode(@"URL").InnerText ?? "").ToLower().Contains("buchungen.csv"))
                        {
                            // The booking table's catch has no continue. The effect is the same,
                            // because this is the last test for the node.
                            var xmlNodesBuchungen = node.SelectSingleNode(@"VariableLength");
                            try
                            {
                                int index=0;
                                foreach (XmlNode xmlNodeBuchungen in xmlNodesBuchungen.ChildNodes)
                                {
                                    Datenfeld datenfeld = new Datenfeld();
                                    try
                                    {
                                        datenfeld.Feld=xmlNodeBuchungen.SelectSingleNode(@"Name").InnerText;
                                    }
                                    catch (Exception)                                    {
                                        continue;
                                    }
                                    thirdPartyProvidersImport.Dict_Buchungen.Add(datenfeld.Feld,index);
                                    index+=1;
                                }
                            }
                            catch (Exception)
                            {
                            }
                        }
                    }
                }
                catch (Exception error)
                {
                    // After this message the dictionaries stay empty or partly filled. The import
                    // still continues, and rows whose key columns are missing are skipped.
                    MessageBox.Show(error.Message+Environment.NewLine+Environment.NewLine+"Keine oder fehlerhafte index.xml vorhanden. Die Konvertierung wird abgebrochen."+Environment.NewLine+Environment.NewLine+"Bitte geben Sie die GDPdU Daten vollständig aus. Vielen Dank.","Index.xml",MessageBoxButtons.OK,MessageBoxIcon.Hand);
                }
            }
            else
            {
                // When index.xml is not in the folder of buchungen.csv, this message is shown, and
                // the import still goes on with empty mappings.
                MessageBox.Show("Keine index.xml gefunden. Konvertierung kann nicht durchgeführt werden.", "DatenfelderErmitteln", MessageBoxButtons.OK, MessageBoxIcon.Hand);  
            }

            allBuchungen.Clear();
        }

    }

/// <summary>
/// Builds DictAdressen from adressen.csv, keyed by the old account number, normalised numerically
/// in the same way as the keys the debtor and creditor imports look up.
/// </summary>
private void Adressen(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        List<string[]> data;
         // A new dictionary on each call drops the addresses from any earlier import.
         DictAdressen = new Dictionary<string, Personenkonto>();

        data = Faktoren.PrepareData(path,new string[]{";"},encoding);
        // zähler is the 1-based row number passed to ErrorResult, so a message can name the
        // failing row.
        int zähler=0;

        foreach(string[] fields in data)
        {
            zähler+=1;

            Personenkonto personenkonto = new Personenkonto();

            try
            {
            // Every address record gets the fiscal year start as its date and the new client
            // number.
            personenkonto.BUCHUNGSDATUMTAG=faktoren.Wj_Beginn;
 
            personenkonto.MANDANT= faktoren.Mandant_Nummer_Neu;

            int index;
            // Rows without a KONTO column in index.xml are skipped. A duplicate KONTO throws on
            // Add and is handled as a row error.
            if(DictAdressenIndexXml.TryGetValue("KONTO",out index))
                { personenkonto.AltKonto=fields[index].Replace("\"",""); }
            else
            { continue;}

             // STRASSE, PLZ and ORT are optional. A missing column leaves that field unset, and
             // the row is still stored.
             if(DictAdressenIndexXml.TryGetValue("STRASSE",out index))
                { personenkonto.STRASSE=fields[index].Replace("\"","");}

             // LK is stored with "DE" replaced by "D". Only a two-letter value is also taken as
             // the ISO code, so "DE" stays "DE" there.
             if(DictAdressenIndexXml.TryGetValue("LK",out index))
                { personenkonto.LAND=fields[index].Replace("\"","").Replace("DE","D");
                    // Length is taken from the quote-stripped original value. So "DE" gives LAND
                    // "D" and LandIsoCode "DE", "AT" gives "AT" for both, and "DEU" gives LAND
                    // "DU" and no ISO code.
                    if(fields[index].Replace("\"","").Length==2)
                        {personenkonto.LandIsoCode=fields[index].Replace("\"","");}
                }

             if(DictAdressenIndexXml.TryGetValue("PLZ",out index))
                { personenkonto.PLZ=fields[index].Replace("\"","");}

             if(DictAdressenIndexXml.TryGetValue("ORT",out index))
                { personenkonto.ORT=fields[index].Replace("\"",""); }

            double araDouble;
            // Numeric account numbers are rewritten through double, so "010000" becomes "10000".
            // The debtor and creditor readers normalise their AltKonto the same way before the
            // lookup.
            if(Double.TryParse(personenkonto.AltKonto,out araDouble))
                {personenkonto.AltKonto=araDouble.ToString(); }

            // The personal account imports read STRASSE, PLZ, ORT and LAND from this dictionary.
            DictAdressen.Add(personenkonto.AltKonto, personenkonto);

            }
            catch (Exception error)
            {
            //Fehlermeldung Ausgabe
                if(personenkonto.ErrorResult(error,zähler).ToString()=="OK")
                    continue;
                else
                {
                    // When ErrorResult does not return "OK", all remaining rows are dropped and
                    // data.Clear is not reached. Addresses stored so far stay in DictAdressen.
                    return;
                }
            }
        }
    data.Clear();
    }

/// <summary>
/// Reads debitor.csv into ListeStammDebitoren. The steps are: convert the account, check it is
/// numeric, multiply, check the range, then join the address.
/// </summary>
private void Debitoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        List<string[]> data;
        // PrepareData returns the rows already split at ';', using the class's encoding.
        data = Faktoren.PrepareData(path,new string[]{";"},encoding);
        
        int zähler=0; 
        foreach(string[] fields in data)
        {
            zähler+=1;
            Personenkonto personenkonto = new Personenkonto();
            try
            {
                // Each debtor gets the fiscal year start and the new client number, like the
                // address records.
                personenkonto.BUCHUNGSDATUMTAG=faktoren.Wj_Beginn;
 
                personenkonto.MANDANT= faktoren.Mandant_Nummer_Neu;
                int index;
                // Without a KONTO column from index.xml every row is skipped, and
                // ListeStammDebitoren stays as it was.
                if(thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("KONTO",out index))
                    {personenkonto.AltKonto=fields[index].Replace("\"","");
                    
                    double araDouble;
                    // Normalising here matches the keys in DictAdressen: "010000" and "10000" both
                    // lead to "10000".
                    if(Double.TryParse(personenkonto.AltKonto,out araDouble))
                        {
                        personenkonto.AltKonto=araDouble.ToString(); 
                        }
                    
                    // The converted number must be numeric. Otherwise the account is rejected, and
                    // it is listed as a hint only when no chart-of-accounts change is active.
                    personenkonto.KONTO=kontenrahmen_Alt. Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        double numberfalseInt;
                        if(!Double.TryParse(personenkonto.KONTO, out numberfalseInt))
                        {
                            if(faktoren.KrWechselAktiv == false)
                            { 
                                personenkonto.Abgelehnt = true;
                                // Liste_Hinweis_Konten_Personenkonten is reached through the type
                                // name, so it is static. This method neither resets it nor keeps
                                // it apart from earlier imports.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                        //Kontenmultiplikation
                            if(faktoren.Multiplikator_Personenkonten>1)
                            {
                                // Example: KONTO "10000" with multiplier 10 becomes "100000". A
                                // multiplier of 1 or below leaves the number unchanged. A KONTO
                                // with a fractional part passes the double check but makes
                                // Convert.ToInt64 throw, so the row goes to the error handler.
                                personenkonto.KONTO=Convert.ToString(Convert.ToInt64(personenkonto.KONTO)*faktoren.Multiplikator_Personenkonten);
                            }

                        // Accounts outside the target range are only listed as hints once the user
                        // confirms the message. Cancelling ends the debtor import.
                        if(Convert.ToInt64(personenkonto.KONTO)<faktoren.Neu_Skr_Von_Debitoren || Convert.ToInt64(personenkonto.KONTO)>faktoren.Neu_Skr_Bis_Debitoren)
                        {
                             // Error_Multiplizieren is called again for each row outside the
                             // range. On any answer other than OK the method returns at once, so
                             // the rows added so far stay unsorted and data is not cleared.
                             if(personenkonto.Error_Multiplizieren("Debitoren")==DialogResult.OK)
                                {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                                }
                                else
                                return;
                        }
                    }
                else
                    { continue;}

            //Adressen
            if(DictAdressen != null && DictAdressen.ContainsKey(personenkonto.AltKonto))
                {
                // Only street, postcode, town and country are copied from the address record. Its
                // LandIsoCode is not copied.
                personenkonto.STRASSE=DictAdressen[personenkonto.AltKonto].STRASSE;
                personenkonto.PLZ=DictAdressen[personenkonto.AltKonto].PLZ;
                personenkonto.ORT=DictAdressen[personenkonto.AltKonto].ORT;
                personenkonto.LAND=DictAdressen[personenkonto.AltKonto].LAND;
                }

                // Without a NAME column, KURZBEZ and BEZEICHNUNG stay unset. With one, BEZEICHNUNG
                // repeats KURZBEZ, including the placeholder.
                if(thirdPartyProvidersImport.Dict_Debitoren.TryGetValue("NAME",out index))
                { 
                    personenkonto.KURZBEZ=fields[index].Replace("\"","");
                    // Debtors delivered without a name still get a placeholder name, so the
                    // account can be created.
                    if(string.IsNullOrEmpty(personenkonto.KURZBEZ))
                    { personenkonto.KURZBEZ="automatische Anlage";}

                    personenkonto.BEZEICHNUNG=personenkonto.KURZBEZ;
                }
        
            //Listeauffüllen
            thirdPartyProvidersImport.ListeStammDebitoren.Add(personenkonto);
            }
        catch (Exception error)
            {
            //Fehlermeldung Ausgabe
                if(personenkonto.ErrorResult(error,zähler).ToString()=="OK")
                    continue;
                else
                {
                    // A non-OK answer from ErrorResult ends the debtor import at this row, again
                    // without sorting.
                    return;
                }
            }
        }
	// Sorting is numeric by the final KONTO, and every entry this method adds has already passed
	// Convert.ToInt64 in the range check. Entries are appended to whatever list the import object
	// already holds, and this method does not clear it.
	data.Clear();		
        //Liste Sorteren
        thirdPartyProvidersImport.ListeStammDebitoren = thirdPartyProvidersImport.ListeStammDebitoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();   
    }

/// <summary>
/// Reads kreditor.csv using the same steps as Debitoren, checked against the creditor range.
/// </summary>
private void Kreditoren(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        List<string[]> data;
        // Each row follows the same steps as in Debitoren. Results go to ListeStammKreditoren, and
        // the range check uses Neu_Skr_Von_Kreditoren to Neu_Skr_Bis_Kreditoren.
        data = Faktoren.PrepareData(path,new string[]{";"},encoding);
        
        int zähler=0; 
        foreach(string[] fields in data)
        {
            zähler+=1;
            Personenkonto personenkonto = new Personenkonto();
            try
            {
                personenkonto.BUCHUNGSDATUMTAG=faktoren.Wj_Beginn;
 
                personenkonto.MANDANT= faktoren.Mandant_Nummer_Neu;
                int index;
                // Without a KONTO column in the creditor mapping, every row is skipped.
                if(thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("KONTO",out index))
                    {personenkonto.AltKonto=fields[index].Replace("\"","");
                    
                    double araDouble;
                    if(Double.TryParse(personenkonto.AltKonto,out araDouble))
                        {personenkonto.AltKonto=araDouble.ToString(); }
                    
                    // Conversion uses the same personal account converter as for debtors. Only the
                    // range checked below differs.
                    personenkonto.KONTO=kontenrahmen_Alt. Konverter_Konto_Personenkonten(personenkonto.AltKonto, faktoren.KrWechselAktiv);

                        double numberfalseInt;
                        if(!Double.TryParse(personenkonto.KONTO, out numberfalseInt))
                        {
                            if(faktoren.KrWechselAktiv == false)
                            { 
                                personenkonto.Abgelehnt = true;
                                // Rejected creditors go into the same static hint list as rejected
                                // debtors.
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                            }
                            else
                            {
                                continue;
                            }
                        }
                        //Kontenmultiplikation
                            if(faktoren.Multiplikator_Personenkonten>1)
                            {
                                // Example: "70000" with multiplier 10 becomes "700000" before the
                                // range check.
                                personenkonto.KONTO=Convert.ToString(Convert.ToInt64(personenkonto.KONTO)*faktoren.Multiplikator_Personenkonten);
                            }

                        if(Convert.ToInt64(personenkonto.KONTO)<faktoren.Neu_Skr_Von_Kreditoren || Convert.ToInt64(personenkonto.KONTO)>faktoren.Neu_Skr_Bis_Kreditoren)
                        {
                             // Uses the creditor label in the out-of-range message, as this range
                             // check is for creditors.
                             if(personenkonto.Error_Multiplizieren("Kreditoren")==DialogResult.OK)
                                {
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Personenkonten.Add(personenkonto);
                                continue;
                                }
                                else
                                return;
                        }
                    
                    
                    }
                else
                    { continue;}
            //Adressen
            if(DictAdressen != null && DictAdressen.ContainsKey(personenkonto.AltKonto))
                {
                // Addresses are joined on the normalised AltKonto, so a creditor and a debtor with
                // the same old number receive the same address.
                personenkonto.STRASSE=DictAdressen[personenkonto.AltKonto].STRASSE;
                personenkonto.PLZ=DictAdressen[personenkonto.AltKonto].PLZ;
                personenkonto.ORT=DictAdressen[personenkonto.AltKonto].ORT;
                personenkonto.LAND=DictAdressen[personenkonto.AltKonto].LAND;
                }
            
            if(thirdPartyProvidersImport.Dict_Kreditoren.TryGetValue("NAME",out index))
                {
                    personenkonto.KURZBEZ=fields[index].Replace("\"","");
                    // An empty name becomes the placeholder, as it does for debtors.
                    if(string.IsNullOrEmpty(personenkonto.KURZBEZ))
                    { personenkonto.KURZBEZ="automatische Anlage";}
                    personenkonto.BEZEICHNUNG=personenkonto.KURZBEZ;
                }
            
		    //Listeauffüllen
            thirdPartyProvidersImport.ListeStammKreditoren.Add(personenkonto);
            }
        catch (Exception error)
            {
            //Fehlermeldung Ausgabe
                if(personenkonto.ErrorResult(error,zähler).ToString()=="OK")
                    continue;
                else
                {
                    // A non-OK answer ends the creditor import, and the rows added so far stay
                    // unsorted.
                    return;
                }
            }
        }
	// The list is sorted by numeric KONTO only after every row has been read.
	data.Clear();		
        //Liste Sorteren
        thirdPartyProvidersImport.ListeStammKreditoren = thirdPartyProvidersImport.ListeStammKreditoren.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();   
    }

/// <summary>
/// Reads sachkto.csv. Each row yields a ledger account and, when the converted number has a
/// separator, a sub-account.
/// </summary>
private void Sachkonten(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        List<string[]> data;
        // Rows are split at ';' and read in the class's encoding.
        data = Faktoren.PrepareData(path,new string[]{";"},encoding);
                
        int zähler=0; 
        foreach(string[] fields in data)
        {
            zähler+=1;   
            // New account and sub-account objects are made for each row, so no values carry over
            // from one row to the next.
            Sachkonto hinweis_Sachkonto = new Sachkonto();
            Unterkonto unterkonto = new Unterkonto();
            try
            {
            hinweis_Sachkonto.BUCHUNGSDATUMTAG=faktoren.Wj_Beginn;
 
            hinweis_Sachkonto.MANDANT= faktoren.Mandant_Nummer_Neu;
            int index;
                //Alt KONTO
                if(thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("KONTO",out index))
                    {
                    hinweis_Sachkonto.AltKonto=fields[index].Replace("\"","");

                    double araDouble;
                    // Normalising removes leading zeros before the chart conversion, so "00480"
                    // becomes "480".
                    if(Double.TryParse(hinweis_Sachkonto.AltKonto,out araDouble))
                        {hinweis_Sachkonto.AltKonto=araDouble.ToString(); }
                    
                    // Konverter_Konto_Sachkonten maps the old number, taking the chart change flag
                    // into account. A non-numeric result ends the row below.
                    hinweis_Sachkonto.KONTO = kontenrahmen_Alt.Konverter_Konto_Sachkonten(hinweis_Sachkonto.AltKonto, faktoren.KrWechselAktiv);
                    
                    double numberOkInt;
                        // Accounts that the chart conversion cannot map to a number are skipped in
                        // both branches. Unlike personal accounts, they are never added to a hint
                        // list.
                        if(!Double.TryParse(hinweis_Sachkonto.KONTO, out numberOkInt))
                        {
                            if(faktoren.KrWechselAktiv == false)
                            { hinweis_Sachkonto.Abgelehnt = true;
                            continue; }
                            else
                            {
                                continue;
                            }
                        }
                    }
                    else
                        { continue;}
            //Kurzbezeichnung
            if(thirdPartyProvidersImport.Dict_Sachkonten.TryGetValue("NAME",out index))
                {hinweis_Sachkonto.KURZBEZ=fields[index].Replace("\"","");
                // The sub-account split below sits inside this NAME block. Without a NAME column,
                // a number with a separator stays unsplit.
                hinweis_Sachkonto.BEZEICHNUNG=fields[index].Replace("\"","");
                      // An empty name becomes "ohne Bezeichnung" in both fields.
                      if(string.IsNullOrEmpty(hinweis_Sachkonto.KURZBEZ))
                            { hinweis_Sachkonto.KURZBEZ=("ohne Bezeichnung"); 
                            hinweis_Sachkonto.BEZEICHNUNG=("ohne Bezeichnung");
                            }
                        //Unterkonten
                        string [] splitKonto;
                        // Ledger numbers that still contain a separator after conversion, such as
                        // "1200.1", are split into main account "1200" and sub-account "1". The
                        // name moves to the sub-account, and the main account's name is cleared.
                        if(hinweis_Sachkonto.KONTO.Contains('.'))
                                { splitKonto = hinweis_Sachkonto.KONTO.Split('.');}
                        else if (hinweis_Sachkonto.KONTO.Contains(','))
                                {splitKonto = hinweis_Sachkonto.KONTO.Split(',');}
                        else
                                { splitKonto=new string [0];}

                        // Only the first two parts are used, so "1200.1.2" gives main account
                        // "1200" and sub-account "1".
                        if(splitKonto.Length > 1)
                        {
                        hinweis_Sachkonto.KONTO = splitKonto[0];
                        // The client number must be numeric, because Convert.ToInt64 otherwise
                        // throws and sends the row to the error handler. The sub-account receives
                        // the fiscal year start, its part of the number, the account name and the
                        // main account number.
                        unterkonto.UnterkontoSachkontoErmitteln(Convert.ToInt64(faktoren.Mandant_Nummer_Neu),faktoren.Wj_Beginn, splitKonto[1], hinweis_Sachkonto.BEZEICHNUNG, splitKonto[0]);
                        hinweis_Sachkonto.KURZBEZ=string.Empty;
                        hinweis_Sachkonto.BEZEICHNUNG=string.Empty;
                        }
                        
            } 


    		
            double test_Int;
                // Number extension runs only for purely numeric accounts. A value with a separator
                // left in it would fail this parse.
                if(Double.TryParse(hinweis_Sachkonto.KONTO,out test_Int))  
                {
                     //3. Multiplikation
                    hinweis_Sachkonto.Sachkonto_Nummern_Erweitern(hinweis_Sachkonto, faktoren);
                }           
                
            //Listenauffüllen
            thirdPartyProvidersImport.ListeStammSachkonten.Add(hinweis_Sachkonto);
            // A sub-account is listed only when UnterkontoSachkontoErmitteln has set record type
            // "UK". Otherwise the empty instance is discarded.
            if(unterkonto.SATZARTUKTO=="UK") thirdPartyProvidersImport.ListeStammUnterkonten.Add(unterkonto);
            }
        catch (Exception error)
            {
            //Fehlermeldung Ausgabe
                if(hinweis_Sachkonto.ErrorResult(error,zähler).ToString()=="OK")
                    continue;
                else
                {
                    // A non-OK answer from ErrorResult ends the ledger import, and both lists keep
                    // their rows unsorted.
                    return;
                }
            }
        }
        // Both lists are sorted numerically by KONTO once all rows have been read.
        data.Clear();		
        //Liste Sorteren
        thirdPartyProvidersImport.ListeStammSachkonten = thirdPartyProvidersImport.ListeStammSachkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
        thirdPartyProvidersImport.ListeStammUnterkonten = thirdPartyProvidersImport.ListeStammUnterkonten.OrderBy(k => Convert.ToInt64(k.KONTO)).ToList();
    }

/// <summary>
/// Reads buchungen.csv using the column positions from index.xml. Rows without KONTO_S are skipped,
/// while KONTO_H and the other columns are optional.
/// </summary>
private void Buchungen_BSL4(string path, Faktoren faktoren, Kontenrahmen kontenrahmen_Alt, ThirdPartyProvidersImport thirdPartyProvidersImport)
    {
        // Each row is processed in this order: account, contra account, amount, document number,
        // document date, text, period, and finally the posting key. The amount is divided by 100,
        // so a raw "12345" gives 123.45, and a non-numeric amount throws and goes to the error
        // handler. A failing check ends the row with continue, and only rows that pass every step
        // reach ListeBuchung.
        List<string[]> data;
        data = Faktoren.PrepareData(path,new string[]{";"},encoding);
            
            // zähler counts every row, including the header and skipped rows, so it matches the
            // row position passed to ErrorResult.
            int zähler=0; 
            foreach(string[] fields in data)
            {
                    zähler+=1;
                    Buchung buchung = new Buchung();
                    // One Unterkonto per row is handed to both Ermitteln_Konto and
                    // Ermitteln_Gegenkonto.
                    Unterkonto unterkonto = new Unterkonto();
                    int index = 0;
                    try
                    {
                        buchung.MANDANT= faktoren.Mandant_Nummer_Neu;
                        // KennungEB starts empty, so the later Equals("true") test never meets
                        // null. Only the BUCHTEXT check sets it to "true".
                        buchung.KennungEB=string.Empty;

                        //Buchungssatznummer
                        if(thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHNR",out index))
                            {              buchung.Buchungssatznummer=fields[index].Replace("\"","");}

                        // The header row is recognised by "kontonr", in any case, in the KONTO_S
                        // column and is skipped before normalising.
                        if(thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO_S", out index))
                        {
                            //Alt Konto
                            buchung.AltKonto=fields[index].Replace("\"","");

                                //Prüfung Titel Datenkranz
                                if(buchung.AltKonto.ToLower().Equals("kontonr"))
                                {continue;}

                            double araDouble;
                            // Numeric account numbers are normalised through double, which removes
                            // leading zeros, for example "0001200" becomes "1200". A value with a
                            // decimal separator keeps its sub-account part in the culture's
                            // format.
                            if(Double.TryParse(buchung.AltKonto,out araDouble))
                                {buchung.AltKonto=araDouble.ToString(); }
                            
                            //Personenkonten skipKonten
                            bool skipKonto=false;
                            
                            double numberAraInt;
                            // Skip checks compare whole numbers, so numeric accounts are truncated
                            // to Int64 before the lookup. Non-numeric accounts are checked as they
                            // are.
                            if(Double.TryParse(buchung.AltKonto,out numberAraInt))
                                {skipKonto=kontenrahmen_Alt.SkipKonto_Check(Convert.ToInt64(Convert.ToDouble(buchung.AltKonto)).ToString());}
                            else
                                {skipKonto=kontenrahmen_Alt.SkipKonto_Check(buchung.AltKonto);}

                                // A skipped account drops the whole booking, with no hint entry.
                                if(skipKonto==true) {continue;}

                            //neues Konto              
                            buchung.KONTO = buchung.Ermitteln_Konto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            // A rejected account drops the row without a trace, while a rejected
                            // contra account below is added to Liste_Hinweis_Konten_Buchungen.
                            if(buchung.Abgelehnt==true)
                                {                       
                                continue;
                                }
                        }
                        else
                            {continue;}

                        // KONTO_H is optional. Every lowercase 'x' is removed before normalising,
                        // so "x1200" becomes "1200", while an uppercase 'X' stays.
                        if(thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("KONTO_H", out index))
                        {
                            //Alt Gegenkonto
                        buchung.AltGegenkonto=fields[index].Replace("\"","").Replace("x",string.Empty);
                            double araDouble;
                            // The contra account is normalised the same way as the account, so
                            // "0001200" gives "1200".
                            if(Double.TryParse(buchung.AltGegenkonto,out araDouble))
                                {buchung.AltGegenkonto=araDouble.ToString(); }
                        
                        //neues Gegenkonto              
                        buchung.GEGENKONTO = buchung.Ermitteln_Gegenkonto(faktoren, kontenrahmen_Alt, unterkonto).ToString();
                            // A rejected contra account is recorded in the hint list under
                            // KONTO/AltKonto. This lets the list show the offending contra account
                            // in the same fields used for rejected accounts.
                            if(buchung.Abgelehnt==true)
                                { buchung.AltKonto=buchung.AltGegenkonto;
                                    buchung.KONTO=buchung.GEGENKONTO;
                                ThirdPartyProvidersImport.Liste_Hinweis_Konten_Buchungen.Add(buchung);
                                continue;  }
                    }
                           
                        //Buchungsbetrag
                        if(thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BETRAG",out index))
                        {if(!string.IsNullOrEmpty(fields[index].Replace("\"","")))
                            { buchung.BETRAG = Convert.ToDouble(fields[index].Replace("\"",""))/100; }}

                        // Rows that carry no amount, or an amount of zero, are skipped. An empty
                        // BETRAG leaves the value at 0 and lands here.
                        if(buchung.BETRAG==0)
						{continue;}
                        
                        //Alt Belegnummer
                        if(thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BELEG",out index))
                        {buchung.BELEGNR=fields[index].Replace("\"","");}

                        //Belegdatum
                        if(thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BEDATUM",out index))
                        {   
                                 // BEDATUM is expected as DDMMYYYY, for example "15032023" becomes
                                 // "15.03.2023". Shorter values make Substring throw, which sends
                                 // the row to the error handler.
                                 string datum_ara=fields[index].Replace("\"",string.Empty);
                                 // A row with an empty document date is dropped entirely, not
                                 // defaulted.
                                 if(!string.IsNullOrEmpty(datum_ara))
                                 {
                                string datum_tag=datum_ara.Substring(0,2);
                                string datum_monat=datum_ara.Substring(2,2);	
                                string datum_jahr=datum_ara.Substring(4,4);
                                     
                                    buchung.BELEGDATUM= datum_tag +"."+datum_monat+"."+datum_jahr;

                                    //Prüfung Belegdatum Wj. Datum
                                DateTime test;
                                // A string that splits correctly but is not a real date, such as
                                // "31022023", falls back to the start of the fiscal year.
                                if(DateTime.TryParse(buchung.BELEGDATUM, out test))
                                    {
                                    // TryParse and Convert.ToDateTime read the dd.MM.yyyy string
                                    // with the current culture.
                                    // BelegdatumsPruefung_ohne_BuchungsdatumTag then checks the
                                    // date against faktoren.
                                    buchung.BelegdatumsPruefung_ohne_BuchungsdatumTag(Convert.ToDateTime(buchung.BELEGDATUM), faktoren);
                                    }
                                    else
                                    {buchung.BELEGDATUM=faktoren.Wj_Beginn;}
                        
                            }
                                 else {continue;} 
                        }

                        //Buchungstext
                        if(thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("BUCHTEXT",out index))
                            {
                            // Semicolons are removed from the text. Only the exact text "eb wert",
                            // in any case, marks an opening balance.
                            buchung.BUCHUNGSTEXT=fields[index].Replace("\"","").Replace(";","");
                                if(buchung.BUCHUNGSTEXT.ToLower().Equals("eb wert"))
                                {
                                    // The marker is a text flag, tested with Equals("true") when
                                    // the posting key is chosen.
                                    buchung.KennungEB="true";
                                }
                            }

                        //Buchungsdatum WJ-Tag Monat 
                        if(thirdPartyProvidersImport.Dict_Buchungen.TryGetValue("PERIODE",out index))
                            {
                            // PERIODE is read from its third and fourth characters as the month,
                            // for example "0103" gives month 3. A value shorter than four
                            // characters throws, and the row goes to the error handler.
                            buchung.WjMonat = Convert.ToInt32(fields[index].Replace("\"","").Substring(2,2));
                                    // Period 00 holds the opening entries. It is moved to the
                                    // first fiscal month so that BuchungsMonat receives a valid
                                    // month.
                                    if(buchung.WjMonat==0)
                                {
                                    buchung.WjMonat=1;
                                }
                            
                            // BuchungsMonat turns the fiscal month into a date, stored as a short
                            // date string in the current culture. Without a PERIODE column,
                            // BUCHUNGSDATUMTAG and the calendar fields stay unset.
                            buchung.BUCHUNGSDATUMTAG=faktoren.BuchungsMonat(Convert.ToInt32(buchung.WjMonat)).ToShortDateString();
                                  
                            // Year and month are read back from the short date string, so
                            // DateTime.Parse uses the same current culture that produced it.
                            buchung.KaldenderJahrJahr=DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Year.ToString();
                            // Example: if BuchungsMonat returns 1 March 2023, KaldenderJahrJahr is
                            // "2023" and KaldenderJahrMonat is "3", without a leading zero.
                            buchung.KaldenderJahrMonat=DateTime.Parse(buchung.BUCHUNGSDATUMTAG).Month.ToString();

                            }
                            
                            // Only rows whose text was exactly "eb wert" (in any case) count as
                            // opening balances and get posting key 7. Every other row is booked
                            // with key 4.
                            if(buchung.KennungEB.Equals("true"))
                                {   
                                    buchung.BUCHUNGSSL="7";
                                    // The full amount is also kept as the carry-forward amount.
                                    buchung.BetragSaldovortrag=buchung.BETRAG;
                                    
                                    // Opening-balance rows booked against the general ledger
                                    // carry-forward account are redirected to the debtor or
                                    // creditor carry-forward account when the other side is a
                                    // personal account, so that every opening balance ends up on
                                    // the carry-forward account of its own account class.
                                    if(Convert.ToInt64(buchung.KONTO)==faktoren.Neu_Skr_Sv_Sach)
                                       {
                                        // Account ranges are tested in ascending order: up to
                                        // Neu_Skr_Bis_Sachkonten is a ledger account, below
                                        // Neu_Skr_Von_Kreditoren is a debtor, anything else is a
                                        // creditor. This assumes debtor numbers lie between the
                                        // two bounds.
                                        if(Convert.ToInt64(buchung.GEGENKONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                                           { buchung.KONTO=faktoren.Neu_Skr_Sv_Sach.ToString();}
                                        else if (Convert.ToInt64(buchung.GEGENKONTO)< faktoren.Neu_Skr_Von_Kreditoren)
                                           { buchung.KONTO=faktoren.Neu_Skr_Sv_Deb.ToString();}
                                        else
                                           { buchung.KONTO=faktoren.Neu_Skr_Sv_Kred.ToString();}
                                       }

                                        else if(Convert.ToInt64(buchung.GEGENKONTO)==faktoren.Neu_Skr_Sv_Sach)
                                        {
                                        // This mirrors the case above for the contra side. With,
                                        // say, Neu_Skr_Sv_Sach 9000, Neu_Skr_Bis_Sachkonten 9999
                                        // and Neu_Skr_Von_Kreditoren 70000, KONTO 10500 is above
                                        // 9999 and below 70000, so GEGENKONTO becomes
                                        // Neu_Skr_Sv_Deb.
                                        if(Convert.ToInt64(buchung.KONTO) <= faktoren.Neu_Skr_Bis_Sachkonten)
                                           { buchung.GEGENKONTO=faktoren.Neu_Skr_Sv_Sach.ToString();}
                                        else if (Convert.ToInt64(buchung.KONTO)< faktoren.Neu_Skr_Von_Kreditoren)
                                           { buchung.GEGENKONTO=faktoren.Neu_Skr_Sv_Deb.ToString();}
                                        else
                                           { buchung.GEGENKONTO=faktoren.Neu_Skr_Sv_Kred.ToString();}
                                        }
                                }
                                else
                                {
                                // Every row not marked as an opening balance gets key 4, whatever
                                // its period.
                                buchung.BUCHUNGSSL="4";
                                }
                            
					//Kontrolle
                    if(buchung.KONTO.Equals(buchung.GEGENKONTO))
                        {continue;}

                        // Rows whose final account and contra account are equal as strings are
                        // dropped just above. All other rows are added in file order, without
                        // sorting.
                        thirdPartyProvidersImport.ListeBuchung.Add(buchung);
                    }
                    catch (Exception error)
                    {
                    //Fehlermeldung Ausgabe
                        if(buchung.ErrorResult(error,zähler).ToString()=="OK")
                            {
                                continue;
                            }
                            else
                            {
                                // A non-OK answer ends the booking import and leaves data
                                // uncleared. Bookings added so far stay in ListeBuchung.
                                return;
                            }
                    }
            }
        data.Clear();
        
    }
#endregion
}
}
