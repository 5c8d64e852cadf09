/*
 * Declares the COM contract of a weighting object whose gaged value, years and variance are set
 * and read per Interval string. WeightedEstimate takes a regression flow with years, area,
 * exponent and variance for one interval and returns a double. Variance and StandardError return
 * arrays, and the XML property exposes the object as a string; WeightType and AreaGaged are plain
 * accessor pairs.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, Guid("fcde3e01-5801-48b0-a801-fc078cb1b5bb"), TypeLibType((short) 0x10d0)]
    public interface _nssWeight
    {
        [DispId(0x60030003)]
        [return: MarshalAs(UnmanagedType.Interface)]
        nssWeight Copy();
        [DispId(0x68030002)]
        int get_WeightType();
        [DispId(0x68030002)]
        void set_WeightType([In, Out] ref int p0);
        [DispId(0x68030001)]
        double get_AreaGaged();
        [DispId(0x68030001)]
        void set_AreaGaged([In, Out] ref double p0);
        /// <summary>
        /// Interval and RegressionFlow go in by value, while the other four doubles are by
        /// reference, so the variables the caller passes may be changed by the call.
        /// </summary>
        [DispId(0x60030006)]
        double WeightedEstimate([In, MarshalAs(UnmanagedType.BStr)] string Interval, [In] double RegressionFlow, [In, Out] ref double RegressionYears, [In, Out] ref double Area, [In, Out] ref double AreaExponent, [In, Out] ref double RegressionVariance);
        /// <summary>
        /// The Set and Get methods for gaged value, years and variance form pairs that take the
        /// same Interval string argument.
        /// </summary>
        [DispId(0x60030007)]
        void SetGagedValue([In, MarshalAs(UnmanagedType.BStr)] string Interval, [In] double GagedValue);
        [DispId(0x60030008)]
        double GetGagedValue([In, MarshalAs(UnmanagedType.BStr)] string Interval);
        [DispId(0x60030009)]
        void SetGagedYears([In, MarshalAs(UnmanagedType.BStr)] string Interval, [In] double GagedYears);
        [DispId(0x6003000a)]
        double GetGagedYears([In, MarshalAs(UnmanagedType.BStr)] string Interval);
        [DispId(0x6003000b)]
        void SetGagedVariance([In, MarshalAs(UnmanagedType.BStr)] string Interval, [In] double GagedVariance);
        [DispId(0x6003000c)]
        double GetGagedVariance([In, MarshalAs(UnmanagedType.BStr)] string Interval);
        /// <summary>
        /// An Array with no MarshalAs attribute is marshaled as a SAFEARRAY, whose bounds the
        /// native side sets, so callers should read GetLowerBound instead of assuming zero.
        /// </summary>
        [DispId(0x6003000d)]
        Array Variance();
        [DispId(0x6003000e)]
        Array StandardError();
        /// <summary>
        /// XML follows the same property pattern: the getter and setter share DispId 0x68030000,
        /// and the setter takes the string by reference.
        /// </summary>
        [DispId(0x68030000)]
        [return: MarshalAs(UnmanagedType.BStr)]
        string get_XML();
        [DispId(0x68030000)]
        void set_XML([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
    }
}
