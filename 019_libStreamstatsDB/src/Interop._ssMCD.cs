/*
 * Declares the COM contract of an MCD object that exposes a database reference, a FastCollection
 * of stations and a PopulateStations method with no arguments.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using FColl;

    [TypeLibType((short) 0x10d0), Guid("f6ef3423-fe03-4c02-b23b-07efef73a96a"), ComImport]
    public interface _ssMCD
    {
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030003)]
        nssDatabase get_DB();
        [DispId(0x68030003)]
        void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        [DispId(0x68030000)]
        void set_Stations([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        /// <summary>
        /// The DispId is shared with the setter above, so late binding on Stations resolves both
        /// accessors through one ID.
        /// </summary>
        [DispId(0x68030000)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FastCollection get_Stations();
        [DispId(0x60030006)]
        void PopulateStations();
    }
}
