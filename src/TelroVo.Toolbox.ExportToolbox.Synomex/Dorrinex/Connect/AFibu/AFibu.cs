/*
 * Declares early-bound COM interop views of two server interfaces: a record of string and int
 * properties that can be read and written, and a two-member container handing out RwZahlungsSl
 * objects. Both use [ComImport] with [TypeIdentifier], so the runtime matches them to the server's
 * interfaces by Guid. Every member is an InternalCall that the runtime forwards to the COM object
 * instead of running .NET code. Strings cross as BSTRs and ints as 32-bit values. Number-indexed
 * fields appear as get_/set_ method pairs sharing one DispId, because C# allows only one indexer
 * per interface.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Dorrinex.Connect.AFibu
{
  /// <summary>
  /// The Guid must equal the server's interface ID: type equivalence rests on it, and a mismatch
  /// makes the cast or QueryInterface on the COM object fail.
  /// </summary>
  [ComImport]
  [Guid("549B0C2F-9053-4EFF-8541-15F883508924")]
  [TypeIdentifier]
  public interface IRwPersKontoData
  {
    /// <summary>
    /// DispIds identify members for late-bound IDispatch calls, while declaration order sets the
    /// vtable slots for early-bound calls, so members here must not be reordered, inserted or
    /// removed.
    /// </summary>
    [DispId(3)]
    string m_Zahlungsart { [DispId(3)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(3)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(4)]
    int m_Zahlungskondition { [DispId(4)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(4)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    /// <summary>
    /// This is the interface's only C# indexer; [IndexerName] publishes it as m_Sortierschluessel,
    /// so data[2] reads or writes DispId 5 with 2 passed as the index.
    /// </summary>
    [DispId(5)]
    [IndexerName("m_Sortierschluessel")]
    int this[int index] { [DispId(5)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(5)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(6)]
    string m_Webadresse { [DispId(6)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(6)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    /// <summary>
    /// Getter only: no setter is declared for m_DFUE, so assigning it does not compile.
    /// </summary>
    [DispId(7)]
    string m_DFUE { [DispId(7)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; }

    [DispId(8)]
    string m_Autotelefon { [DispId(8)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(8)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(9)]
    string m_USTID { [DispId(9)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(9)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(10)]
    string m_Ansprechpartner { [DispId(10)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(10)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(12)]
    string m_VerdichtungsKontp { [DispId(12)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(12)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(13)]
    string m_BuchungstextVorschlag { [DispId(13)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(13)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(15)]
    string m_Strasse { [DispId(15)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(15)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(16)]
    string m_PLZ { [DispId(16)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(16)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(17)]
    string m_Ort { [DispId(17)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(17)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(18)]
    string m_Fax { [DispId(18)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(18)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(19)]
    string m_Email { [DispId(19)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(19)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    /// <summary>
    /// get_m_Telefon and set_m_Telefon share DispId 20 and together form one COM property indexed
    /// by Nummer; they are written as methods because a second named indexer cannot be declared in
    /// C#. Read with get_m_Telefon(n) and write with set_m_Telefon(n, value).
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(20)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string get_m_Telefon([In] int Nummer);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(20)]
    void set_m_Telefon([In] int Nummer, [In] [MarshalAs(UnmanagedType.BStr)] string pVal);

    [DispId(21)]
    string m_Branche { [DispId(21)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(21)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(22)]
    string m_Kundennummer { [DispId(22)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(22)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(23)]
    string m_FreiesFeld1 { [DispId(23)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(23)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(24)]
    string m_FreiesFeld2 { [DispId(24)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(24)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(25)]
    string m_FreiesFeld3 { [DispId(25)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(25)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(26)]
    string m_FreiesFeld4 { [DispId(26)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(26)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(27)]
    string m_FreiesFeld5 { [DispId(27)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(27)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(28)]
    string m_Steuernummer { [DispId(28)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(28)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(29)]
    string m_Steuerschluessel { [DispId(29)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(29)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(30)]
    string m_Kontierungshilfe { [DispId(30)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(30)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(31)]
    int m_DiversesKonto { [DispId(31)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(31)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    [DispId(32)]
    int m_MischKonto { [DispId(32)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(32)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    /// <summary>
    /// DispIds 33, 34 and 39 follow the same pattern: each get_/set_ pair is the getter and setter
    /// of one Nummer-indexed string property, and the server interprets the Nummer value.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(33)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string get_m_IBAN([In] int Nummer);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(33)]
    void set_m_IBAN([In] int Nummer, [In] [MarshalAs(UnmanagedType.BStr)] string pVal);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(34)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string get_m_SWIFT([In] int Nummer);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(34)]
    void set_m_SWIFT([In] int Nummer, [In] [MarshalAs(UnmanagedType.BStr)] string pVal);

    /// <summary>
    /// DispIds 35 and 36 each declare only a getter method, so these indexed strings are read-only
    /// through this interface.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(35)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string get_m_SEPAMandatReferenz_Basislastschrift([In] int Nummer);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(36)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string get_m_SEPAMandatReferenz_Firmenlastschrift([In] int Nummer);

    /// <summary>
    /// Read-only int with no setter, like m_DFUE.
    /// </summary>
    [DispId(38)]
    int m_KontoMahnen { [DispId(38)] [MethodImpl(MethodImplOptions.InternalCall)] get; }

    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(39)]
    [return: MarshalAs(UnmanagedType.BStr)]
    string get_m_Bankname([In] int Nummer);

    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(39)]
    void set_m_Bankname([In] int Nummer, [In] [MarshalAs(UnmanagedType.BStr)] string pVal);

    /// <summary>
    /// Plain int property with getter and setter, marshaled without conversion.
    /// </summary>
    [DispId(40)]
    int m_Sprachschluessel { [DispId(40)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(40)] [MethodImpl(MethodImplOptions.InternalCall)] set; }
  }
  /// <summary>
  /// Unlike the collections in the other interfaces, this one has no Count or indexer, only two
  /// getters that return RwZahlungsSl objects marshaled as COM interface pointers.
  /// </summary>
  [ComImport]
  [Guid("255F78A2-3841-493B-806E-329B4C95FDE7")]
  [TypeIdentifier]
  public interface IRwZahlungsSlContainer
  {
    /// <summary>
    /// A property getter that is a COM call: each read, including one made by a debugger watch
    /// window, calls the server again.
    /// </summary>
    [DispId(1)]
    RwZahlungsSl GetFirst { [DispId(1)] [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] get; }

    /// <summary>
    /// Each read of GetNext is a fresh server call, so store the result in a local before using it
    /// instead of reading the property several times.
    /// </summary>
    [DispId(2)]
    RwZahlungsSl GetNext { [DispId(2)] [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
  }
}
