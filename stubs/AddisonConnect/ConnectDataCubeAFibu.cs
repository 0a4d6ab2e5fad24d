// Stand-in for the ADDISON host's COM library afibu (Addison.Connect.AFibu) as far as the DataCube
// loaders (DataCube.ZalvoVo) call it: fiscal years of a client with their accounts, account sheets
// (postings), open items, tax keys and payment terms; ConnectDataCubeDaten.cs fills the lists from
// the ADDISON stand-in's data file.
using System;
using System.Collections.Generic;
using System.Linq;
using Addison.Connect.ABasic;

namespace Addison.Connect.AFibu
{
    /// <summary>Fibu project of one client: its fiscal years.</summary>
    public partial class AddFibuProjectImp
    {
        /// <summary>Fiscal years by client number.</summary>
        public static Dictionary<int, List<RwFibuWJ>> Wirtschaftsjahre { get; } = new Dictionary<int, List<RwFibuWJ>>();

        public int MandantenNr { get; private set; }

        /// <summary>0 when the client has a fibu project.</summary>
        public int AttachMandantenNr(int mandantenNr) { ConnectDaten.Aktualisieren(); MandantenNr = mandantenNr; return Wirtschaftsjahre.ContainsKey(mandantenNr) ? 0 : 1; }

        private List<RwFibuWJ> Liste => Wirtschaftsjahre.TryGetValue(MandantenNr, out List<RwFibuWJ> liste) ? liste : new List<RwFibuWJ>();

        /// <summary>The fiscal year that contains the given month, or null.</summary>
        public RwFibuWJ get_SearchFibuWJ(int monat, int jahr)
        {
            DateTime tag = new DateTime(jahr, monat, 1);
            return Liste.FirstOrDefault(wj => wj.m_Beginn <= tag && tag <= wj.m_Ende);
        }

        public RwFibuWJ this[int index] => index >= 0 && index < Liste.Count ? Liste[index] : null;
    }

    /// <summary>One fiscal year with its accounts, open items, tax keys and payment terms.</summary>
    public partial class RwFibuWJ
    {
        public DateTime m_Beginn { get; set; }
        public DateTime m_Ende { get; set; }
        public int m_Kontenrahmen { get; set; }
        public int m_Hauswaehrung { get; set; } = 1;
        public int m_Istversteuerer { get; set; }
        public List<RwFibuKonto> Sachkonten { get; } = new List<RwFibuKonto>();
        public List<RwFibuKonto> Debitoren { get; } = new List<RwFibuKonto>();
        public List<RwFibuKonto> Kreditoren { get; } = new List<RwFibuKonto>();
        public List<RwOP> OffenePosten { get; } = new List<RwOP>();
        public List<RwSteuerSl> Steuerschluessel { get; } = new List<RwSteuerSl>();
        public List<RwZahlungsSl> Zahlungskonditionen { get; } = new List<RwZahlungsSl>();

        public RwDebitorkonten m_Debitorkonten => new RwDebitorkonten(Debitoren);
        public RwKreditorkonten m_Kreditorkonten => new RwKreditorkonten(Kreditoren);
        public RwSachkonten m_Sachkonten => new RwSachkonten(Sachkonten);
        public RwOPSuche CreateOPSuche => new RwOPSuche(OffenePosten);
        public RwSteuerSlContainer CreateSteuerSlContainer => new RwSteuerSlContainer(Steuerschluessel);
        public RwZahlungsSlContainer CreateZahlungsSlContainer => new RwZahlungsSlContainer(Zahlungskonditionen);
    }

    /// <summary>Walks a list the COM way: GetFirst, then GetNext until null.</summary>
    public partial class RwKontenListe<T> where T : class
    {
        private readonly List<T> _liste;
        private int _pos = -1;

        public RwKontenListe() : this(new List<T>()) { }
        public RwKontenListe(List<T> liste) { _liste = liste; }

        public T GetFirst { get { _pos = 0; return _pos < _liste.Count ? _liste[_pos] : null; } }
        public T GetNext { get { _pos++; return _pos < _liste.Count ? _liste[_pos] : null; } }
    }

    public class RwDebitorkonten : RwKontenListe<RwFibuKonto>
    {
        public RwDebitorkonten() { }
        public RwDebitorkonten(List<RwFibuKonto> liste) : base(liste) { }
    }

    public class RwKreditorkonten : RwKontenListe<RwFibuKonto>
    {
        public RwKreditorkonten() { }
        public RwKreditorkonten(List<RwFibuKonto> liste) : base(liste) { }
    }

    public class RwSachkonten : RwKontenListe<RwFibuKonto>
    {
        public RwSachkonten() { }
        public RwSachkonten(List<RwFibuKonto> liste) : base(liste) { }
    }

    public class RwSteuerSlContainer : RwKontenListe<RwSteuerSl>
    {
        public RwSteuerSlContainer() { }
        public RwSteuerSlContainer(List<RwSteuerSl> liste) : base(liste) { }
    }

    public class RwZahlungsSlContainer : RwKontenListe<RwZahlungsSl>
    {
        public RwZahlungsSlContainer() { }
        public RwZahlungsSlContainer(List<RwZahlungsSl> liste) : base(liste) { }
    }

    /// <summary>One account (general ledger, customer or supplier) of a fiscal year.</summary>
    public partial class RwFibuKonto
    {
        public string m_KontoNr { get; set; } = string.Empty;
        public string m_Name { get; set; } = string.Empty;
        public string m_Kurzbezeichnung { get; set; } = string.Empty;
        public string m_Kontenart { get; set; } = string.Empty;
        public string m_Hinweis { get; set; } = string.Empty;
        public int m_Gesperrt { get; set; }
        public decimal m_Kreditlimit { get; set; }
        public decimal m_KreditlimitVersichert { get; set; }
        public string m_NameVersicherer { get; set; } = string.Empty;
        public string m_VersicherungsNr { get; set; } = string.Empty;
        public string m_Verband { get; set; } = string.Empty;
        public string m_VerbandsNr { get; set; } = string.Empty;
        public string m_MitgliedsNr { get; set; } = string.Empty;
        public int m_Kost1EingabePflicht { get; set; }
        public int m_Kost2EingabePflicht { get; set; }
        public string SteuerSL { get; set; } = string.Empty;
        public RwPersKontoData m_pPersonenKontoData { get; set; } = new RwPersKontoData();
        public IAddGeschaeftspartner Geschaeftspartner { get; set; } = new IAddGeschaeftspartner();
        public List<RwUnterkonto> Unterkonten { get; } = new List<RwUnterkonto>();
        public List<RwKontenblatt> Buchungen { get; } = new List<RwKontenblatt>();
        /// <summary>Opening balance (index 0) and debit/credit per period 1..14.</summary>
        public double AB { get; set; }
        public double[] Soll { get; } = new double[15];
        public double[] Haben { get; } = new double[15];
        public double[] Plan { get; } = new double[13];

        private int _unterkonto = -1;

        public int m_HasUnterkonten => Unterkonten.Count > 0 ? 1 : 0;
        public int HasBuchungen => Buchungen.Count > 0 ? 1 : 0;
        public IAddGeschaeftspartner GetGP => Geschaeftspartner;
        public RwUnterkonto GetFirstUnterkonto { get { _unterkonto = 0; return _unterkonto < Unterkonten.Count ? Unterkonten[_unterkonto] : null; } }
        public RwUnterkonto GetNextUnterkonto { get { _unterkonto++; return _unterkonto < Unterkonten.Count ? Unterkonten[_unterkonto] : null; } }

        public void SetBuchungskreis(RwBuchungskreisTool buchungskreis) { }

        public double get_m_AB(int periode) => AB;
        /// <summary>Cumulated debit up to the period (14 = the whole year).</summary>
        public double get_m_SaldoSoll(int periode) => Soll.Take(Math.Min(periode, 14) + 1).Sum();
        public double get_m_SaldoHaben(int periode) => Haben.Take(Math.Min(periode, 14) + 1).Sum();
        /// <summary>Closing balance up to the period: opening balance + debit - credit.</summary>
        public double this[int periode] => AB + get_m_SaldoSoll(periode) - get_m_SaldoHaben(periode);
        public string get_m_SteuerSL(DateTime stichtag) => SteuerSL;
        public double get_GetPlanzahlVonBis(int von, int bis) => Plan.Skip(von).Take(bis - von + 1).Sum();
    }

    /// <summary>Sub-account of an account; the indexer gives the balance of a period 1..12.</summary>
    public class RwUnterkonto
    {
        public string m_Nummer { get; set; } = string.Empty;
        public string m_Bezeichnung { get; set; } = string.Empty;
        public double[] Salden { get; } = new double[13];
        public double this[int periode] => periode >= 0 && periode < Salden.Length ? Salden[periode] : 0;
    }

    /// <summary>Address and payment data of a customer or supplier account.</summary>
    public class RwPersKontoData
    {
        public string m_Ansprechpartner { get; set; } = string.Empty;
        public string m_Strasse { get; set; } = string.Empty;
        public string m_PLZ { get; set; } = string.Empty;
        public string m_Ort { get; set; } = string.Empty;
        public string m_Autotelefon { get; set; } = string.Empty;
        public string m_Fax { get; set; } = string.Empty;
        public string m_DFUE { get; set; } = string.Empty;
        public string m_Email { get; set; } = string.Empty;
        public string m_Webadresse { get; set; } = string.Empty;
        public string m_USTID { get; set; } = string.Empty;
        public string m_Steuernummer { get; set; } = string.Empty;
        public string m_Branche { get; set; } = string.Empty;
        public string m_Kundennummer { get; set; } = string.Empty;
        public string m_BuchungstextVorschlag { get; set; } = string.Empty;
        public string m_FreiesFeld1 { get; set; } = string.Empty;
        public string m_FreiesFeld2 { get; set; } = string.Empty;
        public string m_FreiesFeld3 { get; set; } = string.Empty;
        public string m_FreiesFeld4 { get; set; } = string.Empty;
        public string m_FreiesFeld5 { get; set; } = string.Empty;
        public string m_VerdichtungsKontp { get; set; } = string.Empty;
        public string m_Zahlungsart { get; set; } = string.Empty;
        public int m_KontoMahnen { get; set; }
        public int m_MischKonto { get; set; }
        public int m_DiversesKonto { get; set; }
        public int m_Sprachschluessel { get; set; }
        public string m_Steuerschluessel { get; set; } = string.Empty;
        public string m_Kontierungshilfe { get; set; } = string.Empty;
        public int m_Zahlungskondition { get; set; }
        public string[] Telefon { get; } = new string[7];
        public string[] Bankname { get; } = new string[7];
        public string[] IBAN { get; } = new string[7];
        public string[] SWIFT { get; } = new string[7];
        public int[] Sortierschluessel { get; } = new int[7];

        public string get_m_Telefon(int i) => Telefon[i] ?? string.Empty;
        public string get_m_Bankname(int i) => Bankname[i] ?? string.Empty;
        public string get_m_IBAN(int i) => IBAN[i] ?? string.Empty;
        public string get_m_SWIFT(int i) => SWIFT[i] ?? string.Empty;
        public RwIndexiert<string> m_Telefon => new RwIndexiert<string>(get_m_Telefon);
        public RwIndexiert<string> m_Bankname => new RwIndexiert<string>(get_m_Bankname);
        public RwIndexiert<string> m_IBAN => new RwIndexiert<string>(get_m_IBAN);
        public RwIndexiert<string> m_SWIFT => new RwIndexiert<string>(get_m_SWIFT);
        /// <summary>Sort key 1..3.</summary>
        public int this[int i] => Sortierschluessel[i];
    }

    /// <summary>Business partner behind a customer or supplier account.</summary>
    public class IAddGeschaeftspartner
    {
        public string m_Name2 { get; set; } = string.Empty;
        public string m_Name3 { get; set; } = string.Empty;
        public string m_Anrede { get; set; } = string.Empty;
        public string m_Briefanrede { get; set; } = string.Empty;
        public string m_Grussformel { get; set; } = string.Empty;
        public string m_Staat { get; set; } = string.Empty;
        public string m_PLZPostfach { get; set; } = string.Empty;
        public string m_PLZGrossempf { get; set; } = string.Empty;
        public string m_Postfach { get; set; } = string.Empty;
    }

    /// <summary>Which posting circles an account sheet includes.</summary>
    public class RwBuchungskreisTool
    {
        private readonly int[] _kreise = new int[32];
        public void SetBuchungskreis(int kreis, int an) { if (kreis >= 0 && kreis < _kreise.Length) _kreise[kreis] = an; }
        public uint m_Buchungskreis => _kreise.Select((an, kreis) => an != 0 ? 1u << kreis : 0u).Aggregate(0u, (a, b) => a | b);
    }

    /// <summary>
    /// Account sheet: LoadBuchungen selects the postings of one account and period range; the
    /// indexer positions on posting i and answers 0 while there is one, 1 after the last.
    /// </summary>
    public partial class RwKontenblatt
    {
        private List<RwKontenblatt> _geladen = new List<RwKontenblatt>();
        private RwKontenblatt _aktuell;

        public int ExpandVerdichtung { get; set; }
        public uint SetKreis { get; private set; }
        public void SetBuchungskreis(uint buchungskreis) { SetKreis = buchungskreis; }

        public void LoadBuchungen(int mandantenNr, string kontoNr, DateTime jahr, int vonMonat, int bisMonat)
        {
            RwFibuWJ wj = new AddFibuProjectImpFinder(mandantenNr).Suche(jahr);
            RwFibuKonto konto = wj == null ? null : wj.Sachkonten.Concat(wj.Debitoren).Concat(wj.Kreditoren).FirstOrDefault(k => k.m_KontoNr == kontoNr);
            _geladen = konto == null ? new List<RwKontenblatt>() : konto.Buchungen.Where(b => b.m_Buchungsmonat >= vonMonat && b.m_Buchungsmonat <= bisMonat).ToList();
            _aktuell = null;
        }

        public int this[int i]
        {
            get
            {
                if (i < 0 || i >= _geladen.Count) return 1;
                _aktuell = _geladen[i];
                return 0;
            }
        }

        private RwKontenblatt A => _aktuell ?? this;

        // Posting fields: set on the rows of RwFibuKonto.Buchungen, read through the position.
        private string konto = string.Empty, buchungsSl = string.Empty, belegNr = string.Empty, belegNr2 = string.Empty, steuerSl = string.Empty, gegenkonto = string.Empty, text = string.Empty, kost1 = string.Empty, kost2 = string.Empty, erfasstVon = string.Empty, geaendertVon = string.Empty, fallart = string.Empty, waehrungId = string.Empty, waehrungKuerzel = string.Empty, belegLink = string.Empty, filialNr = string.Empty, herkunft = string.Empty;
        private DateTime belegDatum, buchungsDatum, erfassungsdatum, geaendertAm, kostLeistungsDatum, leistungsDatum, versteuerungsZeitraum;
        private double betrag, kurs;
        private decimal menge, transaktionsBetrag;
        private int buchungskreis, buchungsjahr, buchungsmonat, journalSeite, abgestimmt;

        public string m_Konto { get => A.konto; set => konto = value; }
        public int m_Buchungskreis { get => A.buchungskreis; set => buchungskreis = value; }
        public string m_Buchungsschluessel { get => A.buchungsSl; set => buchungsSl = value; }
        public DateTime m_BelegDatum { get => A.belegDatum; set => belegDatum = value; }
        public string m_BelegNr { get => A.belegNr; set => belegNr = value; }
        public string m_BelegNr2 { get => A.belegNr2; set => belegNr2 = value; }
        public string m_Steuerschluessel { get => A.steuerSl; set => steuerSl = value; }
        public string m_Gegenkonto { get => A.gegenkonto; set => gegenkonto = value; }
        public double m_Betrag { get => A.betrag; set => betrag = value; }
        public string m_Buchungstext { get => A.text; set => text = value; }
        public string m_Kost1 { get => A.kost1; set => kost1 = value; }
        public string m_Kost2 { get => A.kost2; set => kost2 = value; }
        public decimal m_Menge { get => A.menge; set => menge = value; }
        public DateTime m_BuchungsDatum { get => A.buchungsDatum; set => buchungsDatum = value; }
        public DateTime m_Erfassungsdatum { get => A.erfassungsdatum; set => erfassungsdatum = value; }
        public string m_ErfasstVon { get => A.erfasstVon; set => erfasstVon = value; }
        public DateTime m_GeaendertAm { get => A.geaendertAm; set => geaendertAm = value; }
        public string m_GeaendertVon { get => A.geaendertVon; set => geaendertVon = value; }
        public string m_13bFallart { get => A.fallart; set => fallart = value; }
        public int m_Buchungsjahr { get => A.buchungsjahr; set => buchungsjahr = value; }
        public int m_Buchungsmonat { get => A.buchungsmonat; set => buchungsmonat = value; }
        public int m_JournalSeite { get => A.journalSeite; set => journalSeite = value; }
        public DateTime m_KostLeistungsDatum { get => A.kostLeistungsDatum; set => kostLeistungsDatum = value; }
        public string m_WaehrungID { get => A.waehrungId; set => waehrungId = value; }
        public string m_WaehrungKuerzel { get => A.waehrungKuerzel; set => waehrungKuerzel = value; }
        public double m_Kurs { get => A.kurs; set => kurs = value; }
        public decimal m_TransaktionsBetrag { get => A.transaktionsBetrag; set => transaktionsBetrag = value; }
        public DateTime m_VersteuerungsZeitraum { get => A.versteuerungsZeitraum; set => versteuerungsZeitraum = value; }
        public DateTime m_LeistungsDatum { get => A.leistungsDatum; set => leistungsDatum = value; }
        public string m_BelegLink { get => A.belegLink; set => belegLink = value; }
        public int m_IsAbgestimmt { get => A.abgestimmt; set => abgestimmt = value; }
        public string m_FilialNr { get => A.filialNr; set => filialNr = value; }
        public string m_Herkunft { get => A.herkunft; set => herkunft = value; }

        public string BuchungsId { get => A.buchungsId; set => buchungsId = value; }
        public string[] FreieFelder { get => A.freieFelder; }
        private string buchungsId = string.Empty;
        private readonly string[] freieFelder = new string[21];

        public string m_BuchungsId => A.buchungsId;
        /// <summary>Free field 1..20 of the posting.</summary>
        public string get_m_FreiesFeld(int nummer) => nummer > 0 && nummer < 21 ? A.freieFelder[nummer] ?? string.Empty : string.Empty;
        public DateTime GetErfassungsdatumMitZeit() => A.erfassungsdatum;
        public string GetBuchungsHerkunft() => A.herkunft;
    }

    internal class AddFibuProjectImpFinder
    {
        private readonly AddFibuProjectImp _projekt = new AddFibuProjectImp();
        public AddFibuProjectImpFinder(int mandantenNr) { _projekt.AttachMandantenNr(mandantenNr); }
        public RwFibuWJ Suche(DateTime tag) => _projekt.get_SearchFibuWJ(tag.Month, tag.Year);
    }

    /// <summary>Open-item search of a fiscal year; the indexer gives hit i or null.</summary>
    public partial class RwOPSuche
    {
        private readonly List<RwOP> _alle;
        private List<RwOP> _treffer = new List<RwOP>();

        public RwOPSuche() : this(new List<RwOP>()) { }
        public RwOPSuche(List<RwOP> alle) { _alle = alle; }

        /// <summary>0 = open items, 1 = cleared items.</summary>
        public int m_AusgezifferterBereich { get; set; }

        public void SearchBelegNr(string kontoNr, string belegNr)
        {
            _treffer = _alle.Where(op => op.m_Konto == kontoNr && op.Ausgeziffert == (m_AusgezifferterBereich != 0) && (belegNr == "*" || op.m_BelegNr == belegNr)).ToList();
        }

        public void SearchBelegNrAndDatum(string kontoNr, string belegNr, DateTime von, DateTime bis)
        {
            SearchBelegNr(kontoNr, belegNr);
            _treffer = _treffer.Where(op => op.m_BelegDatum.Date >= von.Date && op.m_BelegDatum.Date <= bis.Date).ToList();
        }

        public RwOP this[int index] => index >= 0 && index < _treffer.Count ? _treffer[index] : null;
    }

    /// <summary>One open or cleared item.</summary>
    public partial class RwOP
    {
        public string m_Konto { get; set; } = string.Empty;
        public bool Ausgeziffert { get; set; }
        public DateTime m_Auszifferungsdatum { get; set; }
        public string m_BelegNr { get; set; } = string.Empty;
        public string m_BelegNr2 { get; set; } = string.Empty;
        public DateTime m_BelegDatum { get; set; }
        public DateTime m_NettoFaelligkeit { get; set; }
        public string m_Buchungstext { get; set; } = string.Empty;
        public string m_Gegenkonto { get; set; } = string.Empty;
        public string m_Kost1 { get; set; } = string.Empty;
        public string m_Kost2 { get; set; } = string.Empty;
        public double m_Betrag { get; set; }
        public int m_Mahnstufe { get; set; }
        public string m_MahnStatus { get; set; } = string.Empty;
        public int m_IsMahnungGesperrt { get; set; }
        public string m_Steuerart { get; set; } = string.Empty;
        public double m_SteuerProzentsatz { get; set; }
        public int m_WaehrungsID { get; set; }
        public decimal m_WaehrungsKurs { get; set; }
        public string m_Zahlstatus { get; set; } = string.Empty;
        public string m_Vermerk { get; set; } = string.Empty;
        /// <summary>Dunning dates of the stages 0..2.</summary>
        public DateTime[] m_Mahnstufe_Date { get; } = new DateTime[3];
        public DateTime this[int stufe] => m_Mahnstufe_Date[stufe];
    }

    public class RwSteuerSl
    {
        public int m_Nummer { get; set; }
        public string m_Bezeichnung { get; set; } = string.Empty;
        public string m_SteuerartText { get; set; } = string.Empty;
        public double m_ProzentSatz { get; set; }
        public int m_RechenformelBrutto { get; set; }
        public string m_AusbuchungsKonto { get; set; } = string.Empty;
        public string m_ErwerbsteuerKonto { get; set; } = string.Empty;
        public string m_NichtFaelligeUStKonto { get; set; } = string.Empty;
        public string m_SkontoKonto { get; set; } = string.Empty;
        public string m_SteuerKonto { get; set; } = string.Empty;
        public int m_UStVAKezi { get; set; }
        public int m_UStJEKezi { get; set; }
    }

    public class RwZahlungsSl
    {
        public int m_Nummer { get; set; }
        public string m_Bezeichnung { get; set; } = string.Empty;
        public int m_NettoTage { get; set; }
        public double m_SkontoProzent1 { get; set; }
        public double m_SkontoProzent2 { get; set; }
        public double m_SkontoProzent3 { get; set; }
        public int m_SkontoTage1 { get; set; }
        public int m_SkontoTage2 { get; set; }
        public int m_SkontoTage3 { get; set; }
        public int m_SkontoBeiFixNetto { get; set; }
    }
}
