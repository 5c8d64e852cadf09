/*
 * Declares the COM contract of a county object that holds a database reference and a
 * FastCollection of stations, with PopulateStations as its only method.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using FColl;

    [ComImport, Guid("11abdf73-edc6-4824-852d-de79fa1f18ec"), TypeLibType((short) 0x10d0)]
    public interface _ssCounty
    {
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030003)]
        nssDatabase get_DB();
        [DispId(0x68030003)]
        void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        /// <summary>
        /// The Stations setter comes before its getter, while DB lists its getter first; this order
        /// fixes the vtable slots and has to match the native interface.
        /// </summary>
        [DispId(0x68030000)]
        void set_Stations([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030000)]
        FastCollection get_Stations();
        [DispId(0x60030006)]
        void PopulateStations();
    }
}
