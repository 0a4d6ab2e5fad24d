/*
 * Declares the COM interface for a client record, matched by its GUID, with read-only access to
 * its number, name, short name and fibu project object; each getter is called by its DispId.
 */
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;

namespace addisonbasics
{
    /// <summary>
    /// TypeIdentifier lets this declaration count as the same type as any interface with this GUID
    /// in another assembly.
    /// </summary>
    [ComImport]
    [TypeIdentifier]
    [Guid("29EA9B92-68F8-11D2-ADEB-000083F3B333")]
    public interface IAddMandant
    {
        [DispId(3)]
        int m_MandantenNr
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(3)]
            get;
        }

        [DispId(6)]
        string m_Name
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(6)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }

        [DispId(7)]
        AddProject GetFibuProject
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(7)]
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }

        [DispId(11)]
        string m_Kurzname
        {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [DispId(11)]
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
    }
}
