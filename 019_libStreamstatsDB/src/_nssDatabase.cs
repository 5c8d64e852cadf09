/*
 * Declares a dual COM interface for a database object. Three methods return an nssUnits or a
 * FastCollection of units, and eight read/write properties hold seven FastCollections and one
 * ssStatType. Two methods take ids and strings and return an int or a variant. Each property is a
 * get_/set_ pair that shares one DispId in the range 0x68030000 to 0x68030007, so late-bound
 * callers see a single property. Every setter takes its argument by reference and marks it In and
 * Out, so the callee may replace the object the caller's variable points to.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable), Guid("B8DBC848-F786-4779-B02B-CB6BD10D4FF5")]
    public interface _nssDatabase
    {
        /// <summary>
        /// The interface pointer returned is wrapped as nssUnits, so the caller receives a runtime
        /// callable wrapper instead of the raw COM object.
        /// </summary>
        [DispId(0x6003000d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        nssUnits AreaUnits();
        [DispId(0x6003000e), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        nssUnits FlowUnits();
        /// <summary>
        /// Unlike AreaUnits and FlowUnits, Units returns a FastCollection from the FColl library
        /// and not a single nssUnits.
        /// </summary>
        [DispId(0x60030010), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FColl.FastCollection Units();
        /// <summary>
        /// The attribute order here is Interface then Out, but this setter marshals the same way as
        /// the others: the collection goes by reference and may come back changed.
        /// </summary>
        [DispId(0x68030007), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_SelStats([In, MarshalAs(UnmanagedType.Interface), Out] ref FColl.FastCollection p0);
        [DispId(0x68030007), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FColl.FastCollection get_SelStats();
        [DispId(0x68030006), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_StationTypes([In, Out, MarshalAs(UnmanagedType.Interface)] ref FColl.FastCollection p0);
        [DispId(0x68030006), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FColl.FastCollection get_StationTypes();
        /// <summary>
        /// StatType is the only property here that holds a single ssStatType instead of a
        /// collection.
        /// </summary>
        [DispId(0x68030005), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_StatType([In, Out, MarshalAs(UnmanagedType.Interface)] ref ssStatType p0);
        [DispId(0x68030005), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        ssStatType get_StatType();
        [DispId(0x68030004), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_StatisticTypes([In, Out, MarshalAs(UnmanagedType.Interface)] ref FColl.FastCollection p0);
        [DispId(0x68030004), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FColl.FastCollection get_StatisticTypes();
        [DispId(0x68030003), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_Parameters([In, Out, MarshalAs(UnmanagedType.Interface)] ref FColl.FastCollection p0);
        [DispId(0x68030003), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FColl.FastCollection get_Parameters();
        [DispId(0x68030002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_LFStats([In, Out, MarshalAs(UnmanagedType.Interface)] ref FColl.FastCollection p0);
        [DispId(0x68030002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FColl.FastCollection get_LFStats();
        [DispId(0x68030001), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_Returns([In, Out, MarshalAs(UnmanagedType.Interface)] ref FColl.FastCollection p0);
        [DispId(0x68030001), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FColl.FastCollection get_Returns();
        [DispId(0x68030000), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_Sources([In, Out, MarshalAs(UnmanagedType.Interface)] ref FColl.FastCollection p0);
        [DispId(0x68030000), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FColl.FastCollection get_Sources();
        /// <summary>
        /// All six arguments cross as BSTRs, DateTime included, so the caller must format the date
        /// as text itself. The int result is passed straight back from the COM call.
        /// </summary>
        [DispId(0x60030017), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        int RecordUserInfo([In, MarshalAs(UnmanagedType.BStr)] string UserName, [In, MarshalAs(UnmanagedType.BStr)] string LogOnName, [In, MarshalAs(UnmanagedType.BStr)] string Organization, [In, MarshalAs(UnmanagedType.BStr)] string DateTime, [In, MarshalAs(UnmanagedType.BStr)] string Explanation, [In, MarshalAs(UnmanagedType.BStr)] string Where);
        /// <summary>
        /// The result is a VARIANT surfaced as object, so the caller has to check its runtime type.
        /// Id and fldID are plain ints, while RecID, oldval and newval travel as strings.
        /// </summary>
        [DispId(0x60030018), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object RecordChanges([In] int Id, [In, MarshalAs(UnmanagedType.BStr)] string TableName, [In] int fldID, [In, MarshalAs(UnmanagedType.BStr)] string RecID, [In, MarshalAs(UnmanagedType.BStr)] string oldval, [In, MarshalAs(UnmanagedType.BStr)] string newval);
    }
}
