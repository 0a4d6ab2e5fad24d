/*
 * Declares two COM interop interfaces: an enumerable collection extending IStaticCollection, and a
 * record with a read-only number, a writable name and an indexed Version lookup.
 */
using System;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Dorrinex.Connect.ALohn
{
  [ComImport]
  [Guid("D3162C98-DE97-11D1-B6C8-204C4F4F5020")]
  [DefaultMember("Item")]
  [TypeIdentifier]
  public interface IDynamicCollection : IStaticCollection
  {
    /// <summary>
    /// DispId -4 is the standard DISPID_NEWENUM; the custom marshaler wraps the returned
    /// IEnumVARIANT as an IEnumerator, so foreach works.
    /// </summary>
    [MethodImpl(MethodImplOptions.InternalCall)]
    [DispId(-4)]
    [return: MarshalAs(UnmanagedType.CustomMarshaler, MarshalType = "System.Runtime.InteropServices.CustomMarshalers.EnumeratorToEnumVariantMarshaler, CustomMarshalers, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a")]
    System.Collections.IEnumerator GetEnumerator();
  }
  [ComImport]
  [Guid("FD991288-79CB-4228-9380-A3793730B4C3")]
  [TypeIdentifier]
  public interface IPersonal
  {
    [DispId(1)]
    int Nummer { [DispId(1)] [MethodImpl(MethodImplOptions.InternalCall)] get; }

    [DispId(2)]
    string Name { [DispId(2)] [return: MarshalAs(UnmanagedType.BStr)] [MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(2)] [MethodImpl(MethodImplOptions.InternalCall)] set; }

    /// <summary>
    /// Indexed getter published as Version, taking a DateTime and a short, both marked [Optional].
    /// </summary>
    [DispId(4)]
    [IndexerName("Version")]
    PersonalVersion this[
        [In] [Optional] System.DateTime __MIDL__IPersonal0000,
        [In, Optional] short __MIDL__IPersonal0001] { [DispId(4)] [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
  }
}
