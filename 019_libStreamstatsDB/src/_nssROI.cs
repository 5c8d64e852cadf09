/*
 * Defines the COM interface for an ROI object, which links to an nssDatabase and holds a Stations
 * collection of type FastCollection. PopulateStations takes no arguments and returns nothing, so
 * its effect can only be seen through the object's state, such as what get_Stations later returns.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using FColl;

    [ComImport, Guid("A4BCD94B-2050-4A2D-BA59-E2C8977D72CA"), TypeLibType(((short) 4304))]
    public interface _nssROI
    {
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030007)][return: MarshalAs(UnmanagedType.Interface)]
        nssDatabase get_DB();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030007)]
        void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        /// <summary>
        /// In this interface set_Stations comes before get_Stations. Calls bind by slot, so
        /// swapping the two would route each call to the other accessor.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030001)]
        void set_Stations([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030001)][return: MarshalAs(UnmanagedType.Interface)]
        FastCollection get_Stations();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000a)]
        void PopulateStations();
    }
}
