/*
 * Declares COM interfaces through which the program reads and writes objects of an external COM
 * server. IAddGeschaeftspartner has string properties that can be read and set. IAddMandant has
 * mostly read-only properties, some of which return further COM objects. IDynamicCollection can be
 * enumerated. Every accessor is an InternalCall stub, so the runtime forwards each call to the COM
 * object, finds the member by its DispId and converts strings to and from BSTR. The Guid on each
 * interface and the DispId on each member have to match what the server exposes, or calls fail at
 * run time rather than at compile time.
 */
namespace Addison.Connect.ABasic
{
    using System;
    using System.Diagnostics.CodeAnalysis;
    using System.Reflection;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using System.Runtime.Versioning;
    using Addison.Connect.AFibu;
    using System.Collections;

    /// <summary>
    /// ComImport with TypeIdentifier marks this as a local description of an existing COM
    /// interface: no .NET class implements it, and instances only come from the COM server. The
    /// same Guid is declared again in Addison.Connect.AFibu with another set of properties, so
    /// which members a caller can reach depends on which of the two declarations it uses.
    /// </summary>
    [ComImport, TypeIdentifier, Guid("29EA9B95-68F8-11D2-ADEB-000083F3B333")]
    public interface IAddGeschaeftspartner
    {
        /// <summary>
        /// The property and both of its accessors carry the same DispId, because a COM getter and
        /// setter share one member id and differ only in whether a value is read or passed in.
        /// </summary>
        [DispId(5)]
        string m_Strasse {
            // BStr marshaling turns the BSTR returned by the server into a .NET string, and a null
            // BSTR arrives as null.
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall), DispId(5)]
            get;
            // In with BStr passes the string to the server as a BSTR for this call only, and
            // nothing is marshaled back into the caller's variable.
            [MethodImpl(MethodImplOptions.InternalCall), DispId(5)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(6)]
        string m_PLZ {
            [DispId(6), MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [DispId(6), MethodImpl(MethodImplOptions.InternalCall)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(7)]
        string m_Ort {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(7)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [DispId(7), MethodImpl(MethodImplOptions.InternalCall)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(9)]
        string m_Staat {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(9)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(9)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(10)]
        string m_Fax {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(10)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(10)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(13)]
        string m_Tel1 {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall), DispId(13)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(13)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(14)]
        string m_Tel2 {
            [DispId(14), MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [DispId(14), MethodImpl(MethodImplOptions.InternalCall)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(0x10)]
        string m_Mobil {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(0x10)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(0x10)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(0x11)]
        string m_Email {
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(0x11), MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(0x11), MethodImpl(MethodImplOptions.InternalCall)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(0x12)]
        string m_URL {
            [return: MarshalAs(UnmanagedType.BStr)]
            [DispId(0x12), MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(0x12), MethodImpl(MethodImplOptions.InternalCall)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(0x15)]
        string m_Postfach {
            [MethodImpl(MethodImplOptions.InternalCall), DispId(0x15)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall), DispId(0x15)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(0x16)]
        string m_PLZGrossempf {
            [DispId(0x16), MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [DispId(0x16), MethodImpl(MethodImplOptions.InternalCall)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(0x17)]
        string m_PLZPostfach {
            [DispId(0x17), MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [DispId(0x17), MethodImpl(MethodImplOptions.InternalCall)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
    }

    /// <summary>
    /// Only m_Unternehmensgegenstand has a setter, so every other value here can be queried but not
    /// changed through this interface.
    /// </summary>
    [ComImport, TypeIdentifier, Guid("29EA9B92-68F8-11D2-ADEB-000083F3B333")]
    public interface IAddMandant
    {
        /// <summary>
        /// Properties typed as classes of this namespace are marshaled as COM interface pointers,
        /// so the caller gets a runtime wrapper around the server's object.
        /// </summary>
        [DispId(1)]
        Addison.Connect.ABasic.AddGeschaeftspartner m_pPrivatMandant { [DispId(1), MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.Interface)] get; }
        [DispId(2)]
        Addison.Connect.ABasic.AddGeschaeftspartner m_pFirmenMandant { [MethodImpl(MethodImplOptions.InternalCall), DispId(2)] [return: MarshalAs(UnmanagedType.Interface)] get; }
        [DispId(3)]
        int m_MandantenNr { [DispId(3), MethodImpl(MethodImplOptions.InternalCall)] get; }
        [DispId(6)]
        string m_Name { [MethodImpl(MethodImplOptions.InternalCall), DispId(6)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        /// <summary>
        /// GetFibuProject is a property despite its name, so callers read it without parentheses,
        /// and ZahlungsKonditionen checks the result for null before using it.
        /// </summary>
        [DispId(7)]
        Addison.Connect.ABasic.AddProject GetFibuProject { [DispId(7), MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.Interface)] get; }
        [DispId(8)]
        Addison.Connect.ABasic.AddProject GetLohnProject { [MethodImpl(MethodImplOptions.InternalCall), DispId(8)] [return: MarshalAs(UnmanagedType.Interface)] get; }
        [DispId(10)]
        string m_Name2 { [MethodImpl(MethodImplOptions.InternalCall), DispId(10)] [return: MarshalAs(UnmanagedType.BStr)] get; }
        [DispId(11)]
        string m_Kurzname { [return: MarshalAs(UnmanagedType.BStr)] [DispId(11), MethodImpl(MethodImplOptions.InternalCall)] get; }
        [DispId(14)]
        string m_Steuernummer { [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall), DispId(14)] get; }
        [DispId(0x12)]
        int IsTypPrivat { [MethodImpl(MethodImplOptions.InternalCall), DispId(0x12)] get; }
        [DispId(0x18)]
        string m_Unternehmensgegenstand {
            [DispId(0x18), MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [DispId(0x18), MethodImpl(MethodImplOptions.InternalCall)]
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(0x3f)]
        Addison.Connect.ABasic.AddFinanzamt m_pFinanzamt { [DispId(0x3f), MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.Interface)] get; }
        [DispId(0x49)]
        byte m_IsAktiv { [DispId(0x49), MethodImpl(MethodImplOptions.InternalCall)] get; }
    }

    /// <summary>
    /// DefaultMember names Item as the member that late-bound callers use when they index the
    /// collection without naming a member.
    /// </summary>
    [ComImport, TypeIdentifier, DefaultMember("Item"), Guid("D3162C98-DE97-11D1-B6C8-204C4F4F5020")]
    public interface IDynamicCollection : IStaticCollection
    {
        /// <summary>
        /// DispId -4 is the standard COM id for a collection's enumerator. The custom marshaler
        /// wraps the IEnumVARIANT that the server returns as a .NET IEnumerator, which lets foreach
        /// walk the collection. The marshaler is named by its assembly-qualified string, and if
        /// that cannot be loaded at run time the call throws.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(-4)] [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
        IEnumerator GetEnumerator();
    }
}
