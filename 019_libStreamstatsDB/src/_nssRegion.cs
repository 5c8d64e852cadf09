/*
 * Defines the COM interface for a region object in the database library. It links to an
 * nssDatabase and holds three FastCollection properties: Parameters, ROIParameters and DepVars.
 * Each collection is paired with a parameterless Populate method whose result is visible only
 * through the matching getter. Add, Delete and Edit take the region's settings as typed arguments.
 * All members are InternalCall stubs routed through the COM wrapper.
 */
namespace libStreamstatsDB
{
    using FColl;
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("DCDEA0EB-7AC8-428B-8F65-D3F0351407E3"), TypeLibType(((short) 4304))]
    public interface _nssRegion
    {
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030004)][return: MarshalAs(UnmanagedType.Interface)]
        nssDatabase get_DB();
        [DispId(0x68030004), SpecialName, MethodImpl(MethodImplOptions.InternalCall)]
        void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        /// <summary>
        /// Each collection setter is declared before its getter, and that slot order must be kept
        /// for calls to reach the right native method.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030002), SpecialName]
        void set_Parameters([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030002)][return: MarshalAs(UnmanagedType.Interface)]
        FastCollection get_Parameters();
        [DispId(0x6003000e), MethodImpl(MethodImplOptions.InternalCall)]
        void PopulateParameters();
        /// <summary>
        /// ClearROIUserparms takes nothing and returns nothing, so its effect can only be seen
        /// through the object's state.
        /// </summary>
        [DispId(0x6003000f), MethodImpl(MethodImplOptions.InternalCall)]
        void ClearROIUserparms();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030001), SpecialName]
        void set_ROIParameters([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [return: MarshalAs(UnmanagedType.Interface)][DispId(0x68030001), SpecialName, MethodImpl(MethodImplOptions.InternalCall)]
        FastCollection get_ROIParameters();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030010)]
        void PopulateROIParameters();
        [DispId(0x68030000), MethodImpl(MethodImplOptions.InternalCall), SpecialName]
        void set_DepVars([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [SpecialName][return: MarshalAs(UnmanagedType.Interface)][DispId(0x68030000), MethodImpl(MethodImplOptions.InternalCall)]
        FastCollection get_DepVars();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030011)]
        void PopulateDepVars();
        /// <summary>
        /// NoWarnFlg is an optional ref bool, so C# COM callers may leave it out. When it is
        /// passed, the native side can write back into the caller's variable.
        /// </summary>
        [DispId(0x60030012), MethodImpl(MethodImplOptions.InternalCall)]
        bool Add([In] int RegType, [MarshalAs(UnmanagedType.BStr), In] string RegName, [In] bool Urban, [In] int RuralInput, [In] int PredInt, [In] int ROIRegnID, [In, Out, Optional] ref bool NoWarnFlg);
        [DispId(0x60030013), MethodImpl(MethodImplOptions.InternalCall)]
        bool Delete();
        /// <summary>
        /// Edit takes RuralInput and PredInt as shorts, where Add takes ints, so a value such as
        /// 40000 that Add accepts must be narrowed and will not fit here.
        /// </summary>
        [DispId(0x60030014), MethodImpl(MethodImplOptions.InternalCall)]
        void Edit([In, MarshalAs(UnmanagedType.BStr)] string NewName, [In] bool Urban, [In] short RuralInput, [In] short PredInt);
    }
}
