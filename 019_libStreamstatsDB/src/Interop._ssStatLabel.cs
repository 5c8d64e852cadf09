/*
 * Declares the COM contract of a statistic label object tied to a database, where Add and Edit
 * take an array of new values and a statistic index and Delete takes nothing.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("5c68df1a-515f-45db-ab7d-7fab23a7de06"), TypeLibType((short) 0x10d0)]
    public interface _ssStatLabel
    {
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030009)]
        nssDatabase get_DB();
        [DispId(0x68030009)]
        void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        /// <summary>
        /// NewValues and StatIndex are both by reference, so the native call can replace the array
        /// or change the index the caller holds.
        /// </summary>
        [DispId(0x6003000a)]
        void Add([In, Out] ref Array NewValues, [In, Out] ref int StatIndex);
        [DispId(0x6003000b)]
        void Delete();
        [DispId(0x6003000c)]
        void Edit([In, Out] ref Array NewValues, [In, Out] ref int StatIndex);
    }
}
