/*
 * Declares a dispatch-only COM interface with one notification, Edited, which COM reaches by
 * dispatch identifier 1 instead of by vtable slot.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, TypeLibType((TypeLibTypeFlags.FHidden | TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FNonExtensible)), Guid("FECD92E1-B71B-4147-B60A-A728F92D9A5C"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    public interface __nssProject
    {
        /// <summary>
        /// With PreserveSig and a void return, a failing result from this call is not raised as a
        /// managed exception.
        /// </summary>
        [DispId(1), MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall, MethodCodeType=MethodCodeType.Runtime)]
        void Edited();
    }
}
