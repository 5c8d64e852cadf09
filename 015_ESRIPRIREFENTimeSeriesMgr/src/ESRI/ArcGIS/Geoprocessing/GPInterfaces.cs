/*
 * Declares two COM interfaces, by their identifiers, so managed code can call an existing
 * geoprocessing tool and its toolbox: a tool gives its name, path, owning toolbox and parameter
 * list, and validates or executes a parameter array, while a toolbox gives its path, its tools and
 * an alias.
 */
using System.Runtime.InteropServices;


namespace ESRI.ArcGIS.Geoprocessing
{
    /// <summary>
    /// Being IUnknown-based, members are reached by their position in this declaration, so
    /// reordering them changes which slot each call lands on.
    /// </summary>
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
    [GuidAttribute("252C58FD-4042-4628-A9D0-DE54C158BA55")]
    [ComImport]
    public interface IGPTool
    {
        [DispId(0x60010000)]
        string Name
        {
            // The name crosses the boundary as a BSTR both when read and when set.
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
            [param: In, MarshalAs(UnmanagedType.BStr)]
            set;
        }
        [DispId(0x60010008)]
        IGPToolbox Toolbox
        {
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        [DispId(0x60010017)]
        string PathName
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        // The members part 007 calls, after the ones above (appending moves no slot).
        ESRI.ArcGIS.esriSystem.IArray ParameterInfo
        {
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        /// <summary>
        /// The messages come back as a COM interface pointer wrapped for managed use.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)]
        ESRI.ArcGIS.Geodatabase.IGPMessages Validate(ESRI.ArcGIS.esriSystem.IArray paramvalues, bool updateValues, IGPEnvironmentManager envMgr);
        void Execute(ESRI.ArcGIS.esriSystem.IArray paramvalues, ESRI.ArcGIS.esriSystem.ITrackCancel trackCancel, IGPEnvironmentManager envMgr, ESRI.ArcGIS.Geodatabase.IGPMessages message);
    }

    [GuidAttribute("8DF04717-E331-49D9-980B-1079D4E61E37")]
    [InterfaceTypeAttribute(ComInterfaceType.InterfaceIsIUnknown)]
    [ComImport]
    public interface IGPToolbox
    {
        [DispId(0x60010000)]
        string PathName
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
        [DispId(0x60010003)]
        IEnumGPTool Tools
        {
            [return: MarshalAs(UnmanagedType.Interface)]
            get;
        }
        // The member part 004 calls, after the ones above (appending moves no slot).
        string Alias
        {
            [return: MarshalAs(UnmanagedType.BStr)]
            get;
        }
    }

   

}
