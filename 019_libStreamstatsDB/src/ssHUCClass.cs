/*
 * Wraps a registered COM class whose DB and Stations properties and PopulateStations call all run
 * on the COM object. Its DispIds match those of ssCountyClass and ssMCDClass.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using FColl;

    [ComImport, TypeLibType((short) 2), ClassInterface(ClassInterfaceType.None), Guid("F3E33B4F-A69A-494B-B6D6-A75786C4831F")]
    public class ssHUCClass : _ssHUC, ssHUC
    {
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030003)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern nssDatabase get_DB();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030003)]
        public virtual extern void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        /// <summary>
        /// Stations is set by reference, so the caller's FastCollection variable may point
        /// elsewhere after the call. PopulateStations returns nothing directly.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030000)]
        public virtual extern void set_Stations([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030000)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern FastCollection get_Stations();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030006)]
        public virtual extern void PopulateStations();
    }
}
