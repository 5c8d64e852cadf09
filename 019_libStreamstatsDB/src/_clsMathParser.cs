/*
 * Declares a dual COM interface that takes an expression string, reads and writes double values
 * keyed by an int index, a string name or a variant, and returns doubles or a variant from Eval,
 * Eval1 and EvalMulti. Each get_/set_ pair shares one DispId, so a late-bound caller sees the pair
 * as one read/write property.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("27C44D5A-64A7-4CA5-B10C-A333B2D51BD6"), TypeLibType(TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDual | TypeLibTypeFlags.FNonExtensible | TypeLibTypeFlags.FDispatchable)]
    public interface _clsMathParser
    {
        /// <summary>
        /// The expression crosses as a BSTR, and the result comes back as a bool converted from the
        /// COM boolean.
        /// </summary>
        [DispId(0x6003000e), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        bool StoreExpression([In, MarshalAs(UnmanagedType.BStr)] string strExpr);
        /// <summary>
        /// get_VarValue and set_VarValue share DispId 0x68030009, so together they form one indexed
        /// property taking an int.
        /// </summary>
        [DispId(0x68030009), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        double get_VarValue([In] int Index);
        [DispId(0x68030009), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_VarValue([In] int Index, [In] double p1);
        [DispId(0x68030008), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        double get_VarSymb([In, MarshalAs(UnmanagedType.BStr)] string Name);
        [DispId(0x68030008), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_VarSymb([In, MarshalAs(UnmanagedType.BStr)] string Name, [In] double p1);
        /// <summary>
        /// Name is marshalled as a VARIANT (UnmanagedType.Struct), so any value that COM can wrap
        /// in a variant may serve as the key.
        /// </summary>
        [DispId(0x68030007), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        double get_Variable([In, MarshalAs(UnmanagedType.Struct)] object Name);
        [DispId(0x68030007), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void set_Variable([In, MarshalAs(UnmanagedType.Struct)] object Name, [In] double p1);
        [DispId(0x6003000f), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        double Eval();
        [DispId(0x60030010), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        double Eval1([In] double x);
        /// <summary>
        /// VarValue is a SAFEARRAY passed by reference and marked In and Out, so the callee may
        /// change or replace the array the caller holds. Callers may leave out VarName, and the
        /// result comes back as a variant object.
        /// </summary>
        [DispId(0x60030011), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        [return: MarshalAs(UnmanagedType.Struct)]
        object EvalMulti([In, Out] ref Array VarValue, [Optional, In, MarshalAs(UnmanagedType.Struct)] object VarName);
        /// <summary>
        /// ETable is also an in/out array reference, so the caller's variable may hold a different
        /// array after the call.
        /// </summary>
        [DispId(0x6003004d), MethodImpl(MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void ET_Dump([In, Out] ref Array ETable);
    }
}
