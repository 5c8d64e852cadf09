/*
 * Declares the COM contract of a units object that returns a label and an abbreviation for the
 * metric or non-metric case and converts a double according to two metric flags.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("661dc88a-6b39-41cf-9b1c-15dab95a3424"), TypeLibType((short) 0x10d0)]
    public interface _nssUnits
    {
        [return: MarshalAs(UnmanagedType.BStr)]
        [DispId(0x60030006)]
        string Label([In, Out] ref bool Metric);
        [DispId(0x60030007)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string Abbrev([In, Out] ref bool Metric);
        /// <summary>
        /// All three arguments are by reference, so a C# caller must pass variables, not literals,
        /// and may find them changed afterwards.
        /// </summary>
        [DispId(0x60030008)]
        double Convert([In, Out] ref double Value, [In, Out] ref bool IsMetric, [In, Out] ref bool WantMetric);
    }
}
