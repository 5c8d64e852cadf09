/*
 * Exposes a COM scenario object to .NET through the dual interface _nssScenario and the creatable
 * ComImport class nssScenarioClass, whose extern members all forward to the registered COM object.
 * Results come back in three shapes: scalars, BSTR strings, and SAFEARRAYs marshaled as
 * System.Array. Several methods take a bool or an int by reference, so the COM side both reads the
 * value and may write a new one back. Copy and RuralScenario return further scenario objects
 * through the same interface.
 */
namespace libStreamstatsDB {

	using System;
	using System.Runtime.InteropServices;
	using System.Runtime.CompilerServices;

	/// <summary>
	/// Member order in this dual interface sets the vtable slots. Each DispId must equal the one on
	/// the nssScenarioClass member of the same name.
	/// </summary>
	[Guid("7F8E85BB-977B-4D31-943D-97F48DE5E492")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface _nssScenario {

		/// Return Type: BSTR
		[DispId(1610809360)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string ErrorDescription();

		/// Return Type: _nssScenario*
		[DispId(1610809361)]
		[return: MarshalAs(UnmanagedType.Interface)]
		nssScenario Copy();

		/// Return Type: double
		///WantMetric: VARIANT_BOOL*
		[DispId(1610809362)]
		double GetArea([In, Out] ref bool WantMetric);

		
		///Return Type: void
		///newValue: double
		///IsMetric: VARIANT_BOOL*
		[DispId(1610809363)]
		void SetArea([In] double newValue, [In, Out] ref bool IsMetric);

		/// <summary>
		/// An interface-typed property whose value is itself a scenario, so one scenario can refer
		/// to another through the same wrapper type.
		/// </summary>
		[DispId(1745027075)]
		[return: MarshalAs(UnmanagedType.Interface)]
		nssScenario RuralScenario {
			[DispId(1745027075)]
			get;
			[DispId(1745027075)]
			set;
		}

		/// Return Type: void
		[DispId(1610809364)]
		void Edit();

		/// Return Type: void
		[DispId(1610809365)]
		void EditWeight();

		/// Return Type: SAFEARRAY*
		[DispId(1610809366)]
		[return: MarshalAs(UnmanagedType.SafeArray)]
		Array EquivalentYears();

		/// Return Type: SAFEARRAY*
		[DispId(1610809367)]
		[return: MarshalAs(UnmanagedType.SafeArray)]
		Array StdError();

		/// Return Type: SAFEARRAY*
		[DispId(1610809368)]
		[return: MarshalAs(UnmanagedType.SafeArray)]
		Array StdErrorPlus();

		/// Return Type: SAFEARRAY*
		[DispId(1610809369)]
		[return: MarshalAs(UnmanagedType.SafeArray)]
		Array SiteVariance();

		/// Return Type: SAFEARRAY*
		///ValidValues: VARIANT_BOOL*
		[DispId(1610809370)]
		[return: MarshalAs(UnmanagedType.SafeArray)]
		Array PredictionError([In, Out] ref bool ValidValues);

		/// Return Type: SAFEARRAY*
		///ValidValues: VARIANT_BOOL*
		[DispId(1610809371)]
		[return: MarshalAs(UnmanagedType.SafeArray)]
		Array EstimateError([In, Out] ref bool ValidValues);

		/// Return Type: SAFEARRAY*
		[DispId(1610809372)]
		[return: MarshalAs(UnmanagedType.SafeArray)]
		Array PredInts();

		/// Return Type: SAFEARRAY*
		[DispId(1610809374)]
		[return: MarshalAs(UnmanagedType.SafeArray)]
		Array Intervals();

		/// Return Type: double
		///IntervalIndex: long*
		[DispId(1610809375)]
		double Discharge([In, Out] ref int IntervalIndex);

		/// Return Type: SAFEARRAY*
		[DispId(1610809377)]
		[return: MarshalAs(UnmanagedType.SafeArray)]
		Array WeightedDischarges();

		/// Return Type: double
		///WantMetric: VARIANT_BOOL*
		[DispId(1610809381)]
		double MaxFloodEnvelope([In, Out] ref bool WantMetric);

		/// Return Type: BSTR
		[DispId(1610809384)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string EstimateString();

		/// Return Type: SAFEARRAY*
		[DispId(1610809386)]
		[return: MarshalAs(UnmanagedType.SafeArray)]
		Array Discharges();

		/// Return Type: SAFEARRAY*
		[DispId(1610809387)]
		[return: MarshalAs(UnmanagedType.SafeArray)]
		Array Variances();
	}


	[ComImport]
	[Guid("1BB74693-07FD-4D93-8489-642B6BDDC607")]
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	[ClassInterface(ClassInterfaceType.None)]
	public class nssScenarioClass : _nssScenario, nssScenario {

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809360)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string ErrorDescription();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809361)]
		[return: MarshalAs(UnmanagedType.Interface)]
		public virtual extern nssScenario Copy();

		/// <summary>
		/// WantMetric travels both ways: the callee reads it and may write a value back. After the
		/// call, the caller's variable holds whatever the COM object left in it.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809362)]
		public virtual extern double GetArea([In, Out] ref bool WantMetric);

		/// <summary>
		/// newValue is passed by value, while IsMetric goes by reference, matching the
		/// VARIANT_BOOL* in the COM signature.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809363)]
		public virtual extern void SetArea([In] double newValue, [In, Out] ref bool IsMetric);

		[DispId(1745027075)]
		public virtual extern nssScenario RuralScenario {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027075)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027075)]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
		}

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809364)]
		public virtual extern void Edit();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809365)]
		public virtual extern void EditWeight();

		/// <summary>
		/// The return type is System.Array because a SAFEARRAY carries its own element type and
		/// bounds, and those bounds need not start at zero. Read them with GetLowerBound and
		/// GetUpperBound rather than assuming index 0. The same applies to every Array-returning
		/// member below.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809366)]
		public virtual extern Array EquivalentYears();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809367)]
		public virtual extern Array StdError();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809368)]
		public virtual extern Array StdErrorPlus();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809369)]
		public virtual extern Array SiteVariance();

		/// <summary>
		/// ValidValues comes back through the reference alongside the array. EstimateError uses the
		/// same pattern.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809370)]
		public virtual extern Array PredictionError([In, Out] ref bool ValidValues);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809371)]
		public virtual extern Array EstimateError([In, Out] ref bool ValidValues);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809372)]
		public virtual extern Array PredInts();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809374)]
		public virtual extern Array Intervals();

		/// <summary>
		/// IntervalIndex is an int passed by reference. It matches the long* in the COM signature,
		/// because a COM long is 32 bits.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809375)]
		public virtual extern double Discharge([In, Out] ref int IntervalIndex);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809377)]
		public virtual extern Array WeightedDischarges();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809381)]
		public virtual extern double MaxFloodEnvelope([In, Out] ref bool WantMetric);

		/// <summary>
		/// The marshaler converts the BSTR result to a managed string and frees the native copy.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809384)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string EstimateString();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809386)]
		public virtual extern Array Discharges();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809387)]
		public virtual extern Array Variances();
	}
}
