/*
 * Declares the COM contract of a HUC object with the same shape as the county and MCD contracts: a
 * database accessor pair, a Stations collection pair and PopulateStations.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using FColl;

    [Guid("1057884d-8fe5-40e3-accf-b4e4286adbdb"), TypeLibType((short) 0x10d0), ComImport]
    public interface _ssHUC
    {
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030003)]
        nssDatabase get_DB();
        [DispId(0x68030003)]
        void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        /// <summary>
        /// The Guid differs from the county and MCD interfaces, so even with identical members a
        /// HUC object cannot be cast to those interfaces.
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
