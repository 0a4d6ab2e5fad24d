/*
 * COM interop view of a server collection: Count gives its size and the GetAt indexer returns
 * AddKostenstelle interface pointers, with the index base and range left to the server.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace Dorrinex.Connect.AKost
{
  [ComImport]
  [Guid("D028B7A4-2A44-43ED-8F61-3FE713D760DD")]
  [TypeIdentifier]
  public interface IAddKostenstellenVerwaltung
  {
    [DispId(3)]
    int Count { [DispId(3)] [MethodImpl(MethodImplOptions.InternalCall)] get; }

    [DispId(4)]
    [IndexerName("GetAt")]
    AddKostenstelle this[[In] int pos] { [DispId(4)] [return: MarshalAs(UnmanagedType.Interface)] [MethodImpl(MethodImplOptions.InternalCall)] get; }
  }
}
