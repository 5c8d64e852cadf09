/*
 * Declares the COM contract for a state record held by a native library. Each property is a
 * get_/set_ pair that shares one DispId and holds the nssDatabase, one of two nssROI objects or a
 * FastCollection. Five Populate methods, Edit and ClearState complete the contract. Because the
 * interface is ComImport and not dispatch-only, the order in which members are declared is the
 * order of the vtable slots the runtime calls, so members must not be reordered, added or removed
 * in the middle.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using FColl;

    /// <summary>
    /// The Guid must equal the interface ID that the native type library registers; if it differs,
    /// casting a COM object to this interface fails.
    /// </summary>
    [ComImport, Guid("24aa983f-e99e-41d9-ab19-5c6f4f4f94ea"), TypeLibType((short) 0x10d0)]
    public interface _nssState
    {
        /// <summary>
        /// A property's getter and setter share one DispId, as COM property accessors do;
        /// late-bound callers tell them apart by invocation kind, not by ID.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030011)]
        nssDatabase get_DB();
        [DispId(0x68030011)]
        void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x6803000e)]
        nssROI get_ROIPeakData();
        [DispId(0x6803000e)]
        void set_ROIPeakData([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssROI p0);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x6803000d)]
        nssROI get_ROILowData();
        [DispId(0x6803000d)]
        void set_ROILowData([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssROI p0);
        /// <summary>
        /// Here the setter comes before its getter, unlike the DB and ROI pairs; this order is kept
        /// because each declaration takes the next vtable slot.
        /// </summary>
        [DispId(0x6803000a)]
        void set_HUCs([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x6803000a)]
        FastCollection get_HUCs();
        [DispId(0x68030009)]
        void set_StateBasins([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030009)]
        FastCollection get_StateBasins();
        /// <summary>
        /// HUCs, Stations and SelStations have no matching Populate declaration here.
        /// </summary>
        [DispId(0x60030015)]
        void PopulateStateBasins();
        [DispId(0x68030007)]
        void set_Counties([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030007)]
        FastCollection get_Counties();
        [DispId(0x60030016)]
        void PopulateCounties();
        [DispId(0x68030005)]
        void set_MCDs([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030005)]
        FastCollection get_MCDs();
        [DispId(0x60030017)]
        void PopulateMCDs();
        [DispId(0x68030004)]
        void set_Stations([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030004)]
        FastCollection get_Stations();
        [DispId(0x68030003)]
        void set_StatsOnFile([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        /// <summary>
        /// Attribute order on a member has no effect; only member order affects the vtable.
        /// </summary>
        [DispId(0x68030003)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FastCollection get_StatsOnFile();
        [DispId(0x60030019)]
        void PopulateStatsOnFile();
        [DispId(0x68030001)]
        void set_SelStations([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030001)]
        FastCollection get_SelStations();
        [DispId(0x68030000)]
        void set_Regions([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030000)]
        FastCollection get_Regions();
        [DispId(0x6003001b)]
        void PopulateRegions();
        /// <summary>
        /// PeakFlows is passed as a BSTR and the flags by value; SimStations is marshaled as a
        /// 16-bit integer, so it only takes values from -32768 to 32767.
        /// </summary>
        [DispId(0x6003001c)]
        void Edit([In, MarshalAs(UnmanagedType.BStr)] string PeakFlows, [In] bool Cf, [In] bool Distance, [In] bool Regress, [In] bool Regions, [In] short SimStations);
        /// <summary>
        /// DVTable is passed by reference as a BSTR, so the native call can replace the caller's
        /// string.
        /// </summary>
        [DispId(0x6003001d)]
        void ClearState([In, Out, MarshalAs(UnmanagedType.BStr)] ref string DVTable);
    }
}
