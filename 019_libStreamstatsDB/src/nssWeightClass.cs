/*
 * Wraps a registered COM class whose members all run on the COM object. WeightType, AreaGaged and
 * XML are get/set properties, each tied by a shared DispId. The per-interval gaged value, years
 * and variance are written and read through Set/Get pairs that take an Interval string. Variance
 * and StandardError return whole arrays rather than one interval's value.
 */
namespace libStreamstatsDB
{
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;

    [ComImport, ClassInterface(ClassInterfaceType.None), TypeLibType((short) 2), Guid("DC1A7CBF-5CC2-4D3E-A0D9-9BA9C2EBA75E")]
    public class nssWeightClass : _nssWeight, nssWeight
    {
        /// <summary>
        /// The result comes back as a COM interface reference typed nssWeight.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030003)]
        [return: MarshalAs(UnmanagedType.Interface)]
        public virtual extern nssWeight Copy();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030002)]
        public virtual extern int get_WeightType();
        /// <summary>
        /// WeightType is a 32-bit int passed by reference, so the caller's variable may hold a new
        /// value after the set.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030002)]
        public virtual extern void set_WeightType([In, Out] ref int p0);
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030001)]
        public virtual extern double get_AreaGaged();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030001)]
        public virtual extern void set_AreaGaged([In, Out] ref double p0);
        /// <summary>
        /// Interval and RegressionFlow go in by value. RegressionYears, Area, AreaExponent and
        /// RegressionVariance go by reference, so those four caller variables may change after the
        /// call.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030006)]
        public virtual extern double WeightedEstimate([In, MarshalAs(UnmanagedType.BStr)] string Interval, [In] double RegressionFlow, [In, Out] ref double RegressionYears, [In, Out] ref double Area, [In, Out] ref double AreaExponent, [In, Out] ref double RegressionVariance);
        /// <summary>
        /// Takes the same Interval string parameter as GetGagedValue. The gaged value itself goes
        /// in by value, so the caller's variable is never written back.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030007)]
        public virtual extern void SetGagedValue([In, MarshalAs(UnmanagedType.BStr)] string Interval, [In] double GagedValue);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030008)]
        public virtual extern double GetGagedValue([In, MarshalAs(UnmanagedType.BStr)] string Interval);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x60030009)]
        public virtual extern void SetGagedYears([In, MarshalAs(UnmanagedType.BStr)] string Interval, [In] double GagedYears);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000a)]
        public virtual extern double GetGagedYears([In, MarshalAs(UnmanagedType.BStr)] string Interval);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000b)]
        public virtual extern void SetGagedVariance([In, MarshalAs(UnmanagedType.BStr)] string Interval, [In] double GagedVariance);
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000c)]
        public virtual extern double GetGagedVariance([In, MarshalAs(UnmanagedType.BStr)] string Interval);
        /// <summary>
        /// The result is marshaled from a SAFEARRAY as a plain Array, and the COM side sets its
        /// element type and bounds. Read the bounds with GetLowerBound and GetUpperBound instead of
        /// assuming they start at zero.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000d)]
        public virtual extern Array Variance();
        [MethodImpl(MethodImplOptions.InternalCall), DispId(0x6003000e)]
        public virtual extern Array StandardError();
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030000)]
        [return: MarshalAs(UnmanagedType.BStr)]
        public virtual extern string get_XML();
        /// <summary>
        /// Unlike the other Set methods here, the XML setter takes its string by reference as a
        /// BSTR, so it needs a variable, not a literal.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall), SpecialName, DispId(0x68030000)]
        public virtual extern void set_XML([In, Out, MarshalAs(UnmanagedType.BStr)] ref string p0);
    }
}
