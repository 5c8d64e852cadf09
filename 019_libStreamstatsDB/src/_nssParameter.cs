/*
 * Defines the COM interface that managed code uses to reach a parameter object in the streamstats
 * database library. Every member is an InternalCall stub, so each call goes through the runtime's
 * COM wrapper to the native implementation and never to C# code. The DB and Region accessor pairs
 * tie the parameter to an nssDatabase and an nssRegion. Minimum and maximum values move through
 * Get/Set methods that also carry a bool flag, and Add, AddROIUserParm, Delete and Edit take plain
 * strings, bools and numbers.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    /// <summary>
    /// Casting a COM object to this interface runs QueryInterface with this Guid, so a Guid that
    /// differs from the native one makes the cast throw InvalidCastException. Calls bind by vtable
    /// slot, so the members must stay in their declared order.
    /// </summary>
    [ComImport, TypeLibType(((short) 4304)), Guid("A5E8E1F3-F32E-45F3-9C6E-8F68DC298E9D")]
    public interface _nssParameter
    {
        /// <summary>
        /// get_DB and set_DB share one DispId and are marked SpecialName, so together they form the
        /// single DB property.
        /// </summary>
        [DispId(0x6803000f)][return: MarshalAs(UnmanagedType.Interface)][MethodImpl(MethodImplOptions.InternalCall), SpecialName]
        nssDatabase get_DB();
        /// <summary>
        /// The setter takes its value by ref, so callers must pass a variable rather than an
        /// expression, and the native side may write back into it.
        /// </summary>
        [SpecialName, DispId(0x6803000f), MethodImpl(MethodImplOptions.InternalCall)]
        void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        /// <summary>
        /// WantMetric is passed In/Out by ref, so the native code can overwrite the caller's
        /// variable; re-read it after the call if its value still matters.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030010)]
        double GetMin([In, Out] ref bool WantMetric);
        /// <summary>
        /// newValue goes in by value, but the IsMetric flag is passed by ref, just as in GetMin.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030011)]
        void SetMin([In] double newValue, [In, Out] ref bool IsMetric);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030012)]
        double GetMax([In, Out] ref bool WantMetric);
        [DispId(0x60030013), MethodImpl(MethodImplOptions.InternalCall)]
        void SetMax([In] double newValue, [In, Out] ref bool IsMetric);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030005)][return: MarshalAs(UnmanagedType.Interface)]
        nssRegion get_Region();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030005), SpecialName]
        void set_Region([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssRegion p0);
        /// <summary>
        /// Min, Max and ConvFlag are marshalled as BSTRs, so numeric bounds must be formatted as
        /// text before the call, for example 0.5 as "0.5".
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030014)]
        bool Add([In, MarshalAs(UnmanagedType.Interface)] nssRegion Region, [In, MarshalAs(UnmanagedType.BStr)] string StatLabel, [In, MarshalAs(UnmanagedType.BStr)] string Min, [MarshalAs(UnmanagedType.BStr), In] string Max, [MarshalAs(UnmanagedType.BStr), In] string ConvFlag);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030015)]
        bool AddROIUserParm([MarshalAs(UnmanagedType.Interface), In] nssRegion Region, [In, MarshalAs(UnmanagedType.BStr)] string StatLabel, [In, MarshalAs(UnmanagedType.BStr)] string CorrelationType, [In] bool SimVar, [In] bool RegVar);
        [DispId(0x60030016), MethodImpl(MethodImplOptions.InternalCall)]
        bool Delete();
        /// <summary>
        /// Unlike Add, ConvFlag is a short here while Min and Max stay strings, so a caller that
        /// reuses Add's arguments must convert the flag.
        /// </summary>
        [DispId(0x60030017), MethodImpl(MethodImplOptions.InternalCall)]
        void Edit([MarshalAs(UnmanagedType.BStr), In] string StatLabel, [In, MarshalAs(UnmanagedType.BStr)] string Min, [In, MarshalAs(UnmanagedType.BStr)] string Max, [In] short ConvFlag);
    }
}
