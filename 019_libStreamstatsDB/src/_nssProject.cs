/*
 * Defines the COM interface for a project object, which holds its settings as get/set property
 * pairs and exposes a few actions. Every member is an InternalCall stub dispatched to native code
 * through the COM wrapper. The settings are the Metric, Alias, VarLog, AnalysisType, Name,
 * UserName, scenario indexes, XML and filename. The actions are RaiseEdited, UserMessage,
 * LoadNSSdatabase, Clear and Report, and apart from Report and UserMessage they return nothing.
 * Each setter takes its value by ref, so callers always pass variables.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    using VBA;

    /// <summary>
    /// QueryInterface uses this Guid, so it must match the native interface, and the member order
    /// must match its vtable.
    /// </summary>
    [ComImport, ComConversionLoss, Guid("93E0EF52-154A-4DD2-9470-ABBDF49AB9AD"), TypeLibType(((short) 4304))]
    public interface _nssProject
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030011)]
        void RaiseEdited();
        /// <summary>
        /// Buttons and Title are optional ref parameters. Buttons defaults to style 0 and Title to
        /// a fixed title, and C# lets COM callers leave out both the arguments and the ref keyword.
        /// The returned VbMsgBoxResult tells which button was chosen.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030012)]
        VBA.VbMsgBoxResult UserMessage([In, Out, MarshalAs(UnmanagedType.BStr)] ref string Prompt, [In, Out, Optional, DefaultParameterValue((VbMsgBoxStyle) 0)] ref VbMsgBoxStyle Buttons, [Optional, DefaultParameterValue("NSS"), In, Out, MarshalAs(UnmanagedType.BStr)] ref string Title);
        /// <summary>
        /// Each get_/set_ pair shares one DispId and forms a single property, and SpecialName marks
        /// the methods as its accessors.
        /// </summary>
        [SpecialName, DispId(0x6803000c), MethodImpl(MethodImplOptions.InternalCall)]
        bool get_Metric();
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall), DispId(0x6803000c)]
        void set_Metric([In, Out] ref bool p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x6803000b)]
        bool get_Alias();
        [SpecialName, DispId(0x6803000b), MethodImpl(MethodImplOptions.InternalCall)]
        void set_Alias([In, Out] ref bool p0);
        /// <summary>
        /// AnalysisType is a short, so values from an int source must lie within -32768 to 32767
        /// before they are assigned.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6803000a), SpecialName]
        short get_AnalysisType();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6803000a), SpecialName]
        void set_AnalysisType([In, Out] ref short p0);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030009), SpecialName]
        bool get_VarLog();
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030009)]
        void set_VarLog([In, Out] ref bool p0);
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030008)][return: MarshalAs(UnmanagedType.BStr)]
        string get_Name();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030008), SpecialName]
        void set_Name([MarshalAs(UnmanagedType.BStr), In, Out] ref string p0);
        [return: MarshalAs(UnmanagedType.BStr)][DispId(0x68030007), SpecialName, MethodImpl(MethodImplOptions.InternalCall)]
        string get_UserName();
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030007)]
        void set_UserName([MarshalAs(UnmanagedType.BStr), In, Out] ref string p0);
        /// <summary>
        /// The rural and urban scenario properties are 32-bit ints, unlike the short AnalysisType.
        /// </summary>
        [SpecialName, DispId(0x68030006), MethodImpl(MethodImplOptions.InternalCall)]
        int get_CurrentRuralScenario();
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030006)]
        void set_CurrentRuralScenario([In, Out] ref int p0);
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030005)]
        int get_CurrentUrbanScenario();
        [SpecialName, MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030005)]
        void set_CurrentUrbanScenario([In, Out] ref int p0);
        [return: MarshalAs(UnmanagedType.BStr)][MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030004), SpecialName]
        string get_XML();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030004)]
        void set_XML([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
        [SpecialName][return: MarshalAs(UnmanagedType.BStr)][DispId(0x68030003), MethodImpl(MethodImplOptions.InternalCall)]
        string get_filename();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030003)]
        void set_filename([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
        /// <summary>
        /// filename is an In/Out BSTR passed by ref, so the native loader can replace the caller's
        /// string.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030013)]
        void LoadNSSdatabase([In, Out, MarshalAs(UnmanagedType.BStr)] ref string filename);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030014)]
        void Clear();
        /// <summary>
        /// Report returns its text as a BSTR, which the marshaller turns into a managed string.
        /// </summary>
        [DispId(0x60030015), MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.BStr)]
        string Report();
    }
}
