/*
 * Wraps a registered COM class with a DB property and two methods, Add and Edit, which take the
 * same pair of BSTR arguments. All of the work is done by the COM object.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, ClassInterface(ClassInterfaceType.None), TypeLibType((short) 2), Guid("5137F39A-1707-41A8-8249-0EE1D6C1B335")]
    public class ssSourceClass : _ssSource, ssSource
    {
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030003)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern nssDatabase get_DB();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030003)]
        public virtual extern void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        /// <summary>
        /// Citation and CitationURL are marshaled in by value as BSTRs, so unlike the DB setter
        /// they can be literals. Add and Edit have separate DispIds.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030004)]
        public virtual extern void Add([In, MarshalAs(UnmanagedType.BStr)] string Citation, [In, MarshalAs(UnmanagedType.BStr)] string CitationURL);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030005)]
        public virtual extern void Edit([In, MarshalAs(UnmanagedType.BStr)] string Citation, [In, MarshalAs(UnmanagedType.BStr)] string CitationURL);
    }
}
