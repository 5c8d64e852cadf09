/*
 * Declares the COM contract of a source record that holds a database reference, with Add and Edit
 * each taking a citation and its URL as BSTR strings.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("25c2e8e1-8fed-46df-80b8-4f0690cbd1ee"), TypeLibType((short) 0x10d0)]
    public interface _ssSource
    {
        [return: MarshalAs(UnmanagedType.Interface)]
        [DispId(0x68030003)]
        nssDatabase get_DB();
        [DispId(0x68030003)]
        void set_DB([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssDatabase p0);
        /// <summary>
        /// Add and Edit have the same signature but different DispIds, so late-bound callers reach
        /// each one by its own ID; both pass their strings by value.
        /// </summary>
        [DispId(0x60030004)]
        void Add([In, MarshalAs(UnmanagedType.BStr)] string Citation, [In, MarshalAs(UnmanagedType.BStr)] string CitationURL);
        [DispId(0x60030005)]
        void Edit([In, MarshalAs(UnmanagedType.BStr)] string Citation, [In, MarshalAs(UnmanagedType.BStr)] string CitationURL);
    }
}
