/*
 * Wraps a registered COM class as a managed type. Creating it with new asks COM for the object
 * named by the Guid, and each extern member passes its call through the runtime to that object, so
 * none of the logic runs in managed code. A get_ and set_ method that share a DispId form one
 * property. The Populate methods, Edit and ClearState are plain calls. Collection properties pass
 * FastCollection interface references and DB passes an nssDatabase reference, so this object and
 * its caller work on the same COM objects.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using FColl;

    /// <summary>
    /// TypeLibType value 2 is the type-library flag that marks the class as creatable.
    /// ClassInterfaceType.None means no extra class interface is generated, so callers reach the
    /// object only through _nssState and nssState.
    /// </summary>
    [ComImport, TypeLibType((short) 2), ClassInterface(ClassInterfaceType.None), Guid("CF5010D9-88B1-42DC-A339-A244BEE925A4")]
    public class nssStateClass : _nssState, nssState
    {
        /// <summary>
        /// InternalCall with no body lets the runtime send the call to the COM object. DispId
        /// 0x68030011 is shared with set_DB, which makes the two one property, so changing only one
        /// of the ids would split them.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030011)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern nssDatabase get_DB();
        /// <summary>
        /// The value is passed by reference with In and Out, so the caller must pass a variable.
        /// Whatever reference the COM side leaves in it is copied back into that variable after the
        /// call.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030011)]
        public virtual extern void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        /// <summary>
        /// Returns a COM interface pointer wrapped as nssROI. It shares DispId 0x6803000e with
        /// set_ROIPeakData.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x6803000e)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern nssROI get_ROIPeakData();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x6803000e)]
        public virtual extern void set_ROIPeakData([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssROI p0);
        /// <summary>
        /// ROILowData uses its own DispId, 0x6803000d, so it is a separate property from
        /// ROIPeakData even though both hold nssROI.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x6803000d)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern nssROI get_ROILowData();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x6803000d)]
        public virtual extern void set_ROILowData([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssROI p0);
        /// <summary>
        /// As with every setter in this class, the collection is passed by reference, so the
        /// caller's FastCollection variable may point to a different object when the call returns.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x6803000a)]
        public virtual extern void set_HUCs([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x6803000a)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern FastCollection get_HUCs();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030009)]
        public virtual extern void set_StateBasins([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030009)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern FastCollection get_StateBasins();
        /// <summary>
        /// In this class, plain methods have DispIds starting 0x6003 and property accessors have
        /// ids starting 0x6803. This keeps PopulateStateBasins apart from the StateBasins property.
        /// It takes no arguments and returns nothing, so the caller gets no collection back from
        /// the call itself.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030015)]
        public virtual extern void PopulateStateBasins();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030007)]
        public virtual extern void set_Counties([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030007)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern FastCollection get_Counties();
        /// <summary>
        /// Like the other Populate methods, it takes no input and returns void, and any failure on
        /// the COM side reaches managed code as an exception.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030016)]
        public virtual extern void PopulateCounties();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030005)]
        public virtual extern void set_MCDs([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030005)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern FastCollection get_MCDs();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030017)]
        public virtual extern void PopulateMCDs();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030004)]
        public virtual extern void set_Stations([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030004)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern FastCollection get_Stations();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030003)]
        public virtual extern void set_StatsOnFile([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030003)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern FastCollection get_StatsOnFile();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030019)]
        public virtual extern void PopulateStatsOnFile();
        /// <summary>
        /// SelStations and Stations are separate properties with DispIds 0x68030001 and 0x68030004,
        /// even though both hold FastCollection references.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030001)]
        public virtual extern void set_SelStations([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030001)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern FastCollection get_SelStations();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030000)]
        public virtual extern void set_Regions([In, Out, MarshalAs(UnmanagedType.Interface)] ref FastCollection p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030000)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern FastCollection get_Regions();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003001b)]
        public virtual extern void PopulateRegions();
        /// <summary>
        /// PeakFlows is marshaled in as a BSTR. The five bool flags go in by value and, under the
        /// COM interop default, are sent as VARIANT_BOOL. SimStations is a 16-bit short, so values
        /// above 32767 can't be passed.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003001c)]
        public virtual extern void Edit([In, MarshalAs(UnmanagedType.BStr)] string PeakFlows, [In] bool Cf, [In] bool Distance, [In] bool Regress, [In] bool Regions, [In] short SimStations);
        /// <summary>
        /// DVTable is passed by reference as a BSTR, so the caller must supply a string variable,
        /// which may hold a new string when the call returns.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003001d)]
        public virtual extern void ClearState([In, Out, MarshalAs(UnmanagedType.BStr)] ref string DVTable);
    }
}
