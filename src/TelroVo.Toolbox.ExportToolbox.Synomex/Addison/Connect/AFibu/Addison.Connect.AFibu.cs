/*
 * Declares a second local view of the COM interface Guid that
 * Addison.Connect.ABasic.IAddGeschaeftspartner also uses, listing string properties that can each
 * be read and set. Every accessor is an InternalCall stub that the runtime forwards to the COM
 * object by DispId, converting strings to and from BSTR.
 */
namespace Addison.Connect.AFibu
{
	using System;
	using System.Diagnostics.CodeAnalysis;
	using System.Runtime.CompilerServices;
	using System.Runtime.InteropServices;
	using System.Runtime.Versioning;

	/// <summary>
	/// Both declarations carry m_Staat, m_Postfach, m_PLZGrossempf and m_PLZPostfach with the
	/// DispIds 9, 0x15, 0x16 and 0x17. If one side's id were changed, the two views would address
	/// different members of the same server object.
	/// </summary>
	[ComImport, TypeIdentifier, Guid("29EA9B95-68F8-11D2-ADEB-000083F3B333")]
	public interface IAddGeschaeftspartner
	{
		[DispId(2)]
		string m_Name2 { [MethodImpl(MethodImplOptions.InternalCall), DispId(2)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(2), MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
		[DispId(3)]
		string m_Name3 { [MethodImpl(MethodImplOptions.InternalCall), DispId(3)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(3), MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
		[DispId(9)]
		string m_Staat { [return: MarshalAs(UnmanagedType.BStr)] [DispId(9), MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall), DispId(9)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
		[DispId(0x15)]
		string m_Postfach { [DispId(0x15), MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(0x15), MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
		[DispId(0x16)]
		string m_PLZGrossempf { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x16), MethodImpl(MethodImplOptions.InternalCall)] get; [DispId(0x16), MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
		[DispId(0x17)]
		string m_PLZPostfach { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x17), MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall), DispId(0x17)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
		/// <summary>
		/// Each accessor is declared on one line here but carries the same attributes as the
		/// multi-line form in the other namespace: the DispId on getter and setter, BStr on the
		/// return value, and In with BStr on the setter's value.
		/// </summary>
		[DispId(0x18)]
		string m_Anrede { [DispId(0x18), MethodImpl(MethodImplOptions.InternalCall)] [return: MarshalAs(UnmanagedType.BStr)] get; [DispId(0x18), MethodImpl(MethodImplOptions.InternalCall)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
		[DispId(0x19)]
		string m_Briefanrede { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x19), MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall), DispId(0x19)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
		[DispId(0x1a)]
		string m_Grussformel { [return: MarshalAs(UnmanagedType.BStr)] [DispId(0x1a), MethodImpl(MethodImplOptions.InternalCall)] get; [MethodImpl(MethodImplOptions.InternalCall), DispId(0x1a)] [param: In, MarshalAs(UnmanagedType.BStr)] set; }
	}
}
