/*
 * Defines the COM interface for a scenario object, whose members return computed figures from
 * native code. Most results come back as System.Array, marshalled from SAFEARRAYs. Area and flood
 * envelope values take a bool flag by ref. Copy returns another nssScenario, and the RuralScenario
 * property lets one scenario refer to another. Every call is an InternalCall dispatched through
 * the COM wrapper.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("221BCE54-385E-4349-862F-8876590EF576"), TypeLibType(((short) 4304))]
    public interface _nssScenario
    {
        /// <summary>
        /// ErrorDescription returns its message as a BSTR converted to a managed string.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)][return: MarshalAs(UnmanagedType.BStr)][DispId(0x60030010)]
        string ErrorDescription();
        [return: MarshalAs(UnmanagedType.Interface)][DispId(0x60030011), MethodImpl(MethodImplOptions.InternalCall)]
        nssScenario Copy();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030012)]
        double GetArea([In, Out] ref bool WantMetric);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030013)]
        void SetArea([In] double newValue, [In, Out] ref bool IsMetric);
        /// <summary>
        /// RuralScenario holds another nssScenario through the same interface, and the setter takes
        /// that reference by ref.
        /// </summary>
        [return: MarshalAs(UnmanagedType.Interface)][MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030003)]
        nssScenario get_RuralScenario();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x68030003), SpecialName]
        void set_RuralScenario([In, Out, MarshalAs(UnmanagedType.Interface)] ref nssScenario p0);
        [DispId(0x60030014), MethodImpl(MethodImplOptions.InternalCall)]
        void Edit();
        [DispId(0x60030015), MethodImpl(MethodImplOptions.InternalCall)]
        void EditWeight();
        /// <summary>
        /// The Array results come from SAFEARRAYs, which keep their own bounds, so read them with
        /// GetLowerBound and GetUpperBound rather than assuming they start at zero.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030016)]
        Array EquivalentYears();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030017)]
        Array StdError();
        [DispId(0x60030018), MethodImpl(MethodImplOptions.InternalCall)]
        Array StdErrorPlus();
        [DispId(0x60030019), MethodImpl(MethodImplOptions.InternalCall)]
        Array SiteVariance();
        /// <summary>
        /// ValidValues is an In/Out ref flag that the native side can set alongside the returned
        /// array, so check it after the call before using the array.
        /// </summary>
        [DispId(0x6003001a), MethodImpl(MethodImplOptions.InternalCall)]
        Array PredictionError([In, Out] ref bool ValidValues);
        [DispId(0x6003001b), MethodImpl(MethodImplOptions.InternalCall)]
        Array EstimateError([In, Out] ref bool ValidValues);
        [DispId(0x6003001c), MethodImpl(MethodImplOptions.InternalCall)]
        Array PredInts();
        [DispId(0x6003001e), MethodImpl(MethodImplOptions.InternalCall)]
        Array Intervals();
        /// <summary>
        /// IntervalIndex is passed by ref as a 32-bit int and may be written back by the callee.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003001f)]
        double Discharge([In, Out] ref int IntervalIndex);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030021)]
        Array WeightedDischarges();
        /// <summary>
        /// WantMetric is passed by ref here as well, so it needs a variable argument.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030025)]
        double MaxFloodEnvelope([In, Out] ref bool WantMetric);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030028)][return: MarshalAs(UnmanagedType.BStr)]
        string EstimateString();
        [DispId(0x6003002a), MethodImpl(MethodImplOptions.InternalCall)]
        Array Discharges();
        [DispId(0x6003002b), MethodImpl(MethodImplOptions.InternalCall)]
        Array Variances();
    }
}
