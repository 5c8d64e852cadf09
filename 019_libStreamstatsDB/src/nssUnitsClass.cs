/*
 * Wraps a registered COM class whose three methods pass their calls to the COM object. Each method
 * takes its bool and double arguments by reference, so callers must pass variables, and the COM
 * side may change them.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, TypeLibType((short) 2), ClassInterface(ClassInterfaceType.None), Guid("684563E6-AD91-4AF6-8B11-7167D998BC22")]
    public class nssUnitsClass : _nssUnits, nssUnits
    {
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030006)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string Label([In, Out] ref bool Metric);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030007)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string Abbrev([In, Out] ref bool Metric);
        /// <summary>
        /// Value, IsMetric and WantMetric all come back from the call, so read them again after it
        /// returns.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030008)]
        public virtual extern double Convert([In, Out] ref double Value, [In, Out] ref bool IsMetric, [In, Out] ref bool WantMetric);
    }
}
