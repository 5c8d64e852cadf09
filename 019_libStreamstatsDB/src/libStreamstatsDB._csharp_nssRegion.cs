/*
 * Wraps a COM region object for managed callers. _nssRegion is the dual interface, and
 * nssRegionClass is the creatable ComImport class that forwards every extern member to the COM
 * object registered under its Guid. The object holds a database reference and three FastCollection
 * properties, each paired with a Populate method, plus Add, Delete and Edit. In the interface, the
 * order of members and accessors defines the vtable slots that early-bound callers use. The class
 * lists its members in a different order, which works because each one is matched to its interface
 * member by name and signature.
 */
namespace libStreamstatsDB {

	using System;
	using System.Runtime.InteropServices;
	using FColl;
	using System.Runtime.CompilerServices;

	[Guid("150A2442-C345-459A-B4F6-8118118D0699")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface _nssRegion {
		
		[DispId(1745027076)]
		[return: MarshalAs(UnmanagedType.Interface)]
		nssDatabase DB {
			[DispId(1745027076)]
			get;
			[DispId(1745027076)]
			set;
		}

		/// <summary>
		/// As with the other collection properties here, the setter comes before the getter.
		/// Keeping that order keeps the vtable slots matching the COM type.
		/// </summary>
		[DispId(1745027074)]
		[return: MarshalAs(UnmanagedType.Interface)]
		FastCollection Parameters {
			[DispId(1745027074)]
			set;
			[DispId(1745027074)]
			get;
		}

		[DispId(1745027073)]
		[return: MarshalAs(UnmanagedType.Interface)]
		FastCollection ROIParameters {
			[DispId(1745027073)]
			set;
			[DispId(1745027073)]
			get;
		}

		[DispId(1745027072)]
		[return: MarshalAs(UnmanagedType.Interface)]
		FastCollection DepVars {
			[DispId(1745027072)]
			set;
			[DispId(1745027072)]
			get;
		}


		[DispId(1610809358)]
		void PopulateParameters();

		[DispId(1610809359)]
		void ClearROIUserparms();
		
		[DispId(1610809360)]
		void PopulateROIParameters();

		[DispId(1610809361)]
		void PopulateDepVars();

		/// Return Type: VARIANT_BOOL
		///RegType: long
		///RegName: BSTR
		///Urban: VARIANT_BOOL
		///ROIRegnID: long
		///NoWarnFlg: VARIANT_BOOL*
		[DispId(1610809362)]
		bool Add([In] int RegType, [In, MarshalAs(UnmanagedType.BStr)] string RegName, [In] bool Urban, [In] int RuralInput, [In] int PredInt, [In] int ROIRegnID, [In, Out, Optional] ref bool NoWarnFlg);

		/// Return Type: VARIANT_BOOL
		[DispId(1610809363)]
		bool Delete();

		///Return Type: void
		///NewName: BSTR
		///Urban: VARIANT_BOOL
		[DispId(1610809364)]
		void Edit([In, MarshalAs(UnmanagedType.BStr)] string NewName, [In] bool Urban, [In] short RuralInput, [In] short PredInt);
	}

	[ComImport]
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("150A2443-C345-459A-B4F6-8118118D0699")]
	public class nssRegionClass : _nssRegion, nssRegion {

		/// <summary>
		/// This property is interface-typed. Getting it returns a runtime-callable wrapper around
		/// the COM database object, and setting it passes that object's interface pointer across.
		/// </summary>
		[DispId(1745027076)]
		public virtual extern nssDatabase DB {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027076)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027076)]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
		}

		[DispId(1745027074)]
		public virtual extern FastCollection Parameters {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027074)]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027074)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809358)]
		public virtual extern void PopulateParameters();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809359)]
		public virtual extern void ClearROIUserparms();

		[DispId(1745027073)]
		public virtual extern FastCollection ROIParameters {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027073)]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027073)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809360)]
		public virtual extern void PopulateROIParameters();

		[DispId(1745027072)]
		public virtual extern FastCollection DepVars {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027072)]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027072)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
		}

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809361)]
		public virtual extern void PopulateDepVars();

		/// <summary>
		/// The VARIANT_BOOL result is mapped to bool. NoWarnFlg is optional and passed by
		/// reference: a caller may leave it out, and the COM side may write a new value back into
		/// it.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809362)]
		public virtual extern bool Add([In] int RegType, [In, MarshalAs(UnmanagedType.BStr)] string RegName, [In] bool Urban, [In] int RuralInput, [In] int PredInt, [In] int ROIRegnID, [In, Out, Optional] ref bool NoWarnFlg);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809363)]
		public virtual extern bool Delete();

		/// <summary>
		/// Here RuralInput and PredInt are 16-bit shorts, whereas Add takes them as 32-bit ints. A
		/// value such as 40000 fits Add's parameter but not Edit's.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809364)]
		public virtual extern void Edit([In, MarshalAs(UnmanagedType.BStr)] string NewName, [In] bool Urban, [In] short RuralInput, [In] short PredInt);
	}
}
