/*
 * Declares a dual COM interface with read/write properties for an nssRegion, an nssUnits and a
 * FastCollection. Its methods add, edit and delete an entry described mostly by optional strings,
 * and they populate, add and clear a matrix. ComConversionLoss marks that some of the COM type
 * information is not expressed in these managed signatures. As elsewhere, each get_/set_ pair
 * shares one DispId and forms one late-bound property.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable), ComConversionLoss, Guid("535AA890-9EA3-4D87-A2ED-3C8C0B111FF8")]
    public interface _nssDepVar
    {
        /// <summary>
        /// Region uses DispId 0x68030005 and Units uses 0x68030004. Both setters take their
        /// argument by reference, so the callee may swap the caller's object.
        /// </summary>
        [DispId(0x68030005), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        nssRegion get_Region();
        [DispId(0x68030005), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_Region([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssRegion p0);
        [DispId(0x68030004), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_Units([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssUnits p0);
        [DispId(0x68030004), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        nssUnits get_Units();
        /// <summary>
        /// XiVector uses DispId 0x68030002 and holds a FastCollection, not an array.
        /// </summary>
        [DispId(0x68030002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Interface)]
        FColl.FastCollection get_XiVector();
        [DispId(0x68030002), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_XiVector([In, Out, MarshalAs(UnmanagedType.Interface)] ref FColl.FastCollection p0);
        /// <summary>
        /// IsReturn goes by reference, so the callee may change the caller's bool. Every argument
        /// after Name is optional, and all of them cross as BSTRs, numeric-looking ones included.
        /// The int result is returned straight from the COM call.
        /// </summary>
        [DispId(0x6003001a), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        int Add([In, Out] ref bool IsReturn, [In, MarshalAs(UnmanagedType.Interface)] nssRegion Region, [In, MarshalAs(UnmanagedType.BStr)] string Name, [Optional, In, MarshalAs(UnmanagedType.BStr)] string StdErr, [Optional, In, MarshalAs(UnmanagedType.BStr)] string EstErr, [Optional, In, MarshalAs(UnmanagedType.BStr)] string PreErr, [Optional, In, MarshalAs(UnmanagedType.BStr)] string eqyrs, [Optional, In, MarshalAs(UnmanagedType.BStr)] string BCF, [Optional, In, MarshalAs(UnmanagedType.BStr)] string tDist, [Optional, In, MarshalAs(UnmanagedType.BStr)] string Variance, [Optional, In, MarshalAs(UnmanagedType.BStr)] string ExpDA, [Optional, In, MarshalAs(UnmanagedType.BStr)] string Equation, [Optional, In, MarshalAs(UnmanagedType.BStr)] string XiVectorText, [Optional, In, MarshalAs(UnmanagedType.BStr)] string OrderIndex);
        /// <summary>
        /// Delete takes no arguments, so what it acts on is decided by state inside the COM object.
        /// </summary>
        [DispId(0x6003001b), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void Delete();
        /// <summary>
        /// Edit takes the same optional strings as Add, without IsReturn, Region or a result, plus
        /// a Constant argument that Add does not accept.
        /// </summary>
        [DispId(0x6003001c), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void Edit([In, MarshalAs(UnmanagedType.BStr)] string Name, [Optional, In, MarshalAs(UnmanagedType.BStr)] string StdErr, [Optional, In, MarshalAs(UnmanagedType.BStr)] string EstErr, [Optional, In, MarshalAs(UnmanagedType.BStr)] string PreErr, [Optional, In, MarshalAs(UnmanagedType.BStr)] string eqyrs, [Optional, In, MarshalAs(UnmanagedType.BStr)] string Constant, [Optional, In, MarshalAs(UnmanagedType.BStr)] string BCF, [Optional, In, MarshalAs(UnmanagedType.BStr)] string tDist, [Optional, In, MarshalAs(UnmanagedType.BStr)] string Variance, [Optional, In, MarshalAs(UnmanagedType.BStr)] string ExpDA, [Optional, In, MarshalAs(UnmanagedType.BStr)] string Equation, [Optional, In, MarshalAs(UnmanagedType.BStr)] string XiVectorText, [Optional, In, MarshalAs(UnmanagedType.BStr)] string OrderIndex);
        /// <summary>
        /// The matrix comes back as a VARIANT object, so callers must cast it to the array or value
        /// they expect.
        /// </summary>
        [DispId(0x6003001d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object PopulateMatrix();
        /// <summary>
        /// covArray crosses as a SAFEARRAY by reference in both directions and may be changed in
        /// place, while Region and DepVarID are inputs only.
        /// </summary>
        [DispId(0x6003001e), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void AddMatrix([In, MarshalAs(UnmanagedType.Interface)] nssRegion Region, [In] int DepVarID, [In, Out] ref Array covArray);
        /// <summary>
        /// Takes no arguments and reports its outcome as a bool converted from the COM boolean.
        /// </summary>
        [DispId(0x6003001f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        bool ClearOldMatrix();
    }
}
