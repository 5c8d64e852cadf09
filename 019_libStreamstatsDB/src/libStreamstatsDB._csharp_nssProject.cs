/*
 * Declares the managed face of a COM project object so that .NET code can create it and call into
 * it. nssProjectClass has no managed bodies: every member is extern with InternalCall, so the
 * runtime forwards each call to the COM coclass registered under the class's Guid, and `new
 * nssProjectClass()` creates that object through COM. Each member's DispId must equal the one on
 * the matching _nssProject member, because late-bound IDispatch callers find members by that
 * number. The empty __nssProject_Event interface and the ComSourceInterfaces attribute tie the
 * class to the interface it raises events through.
 */
namespace libStreamstatsDB {

	using System;
	using System.Runtime.InteropServices;
	using System.Runtime.CompilerServices;

	/// <summary>
	/// A dual interface with no members. The class lists it among its interfaces, so a reference
	/// can be cast to it, but it adds no callable slots.
	/// </summary>
	[Guid("98ACDFE5-9252-44E7-9CE9-B7FBC3A9D4D1")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface __nssProject_Event {
	}

	[ComImport]
	[Guid("4BE68531-A5A5-4361-AAAB-D3F0C42B37C6")]
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	[ComSourceInterfaces("libStreamstatsDB.__nssProject\0\0")]
	[ClassInterface(ClassInterfaceType.None)]
	public class nssProjectClass : _nssProject, nssProject, __nssProject_Event {

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809361)]
		public virtual extern void RaiseEdited();

		/// <summary>
		/// Prompt, Buttons and Title are all passed by reference, so the COM side may overwrite the
		/// caller's variables. Buttons and Title are optional: a C# caller may leave them out, and
		/// the marshaler then supplies vbOKOnly and the text NSS.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809362)]
		public virtual extern VBA.VbMsgBoxResult UserMessage([In, Out, MarshalAs(UnmanagedType.BStr)] ref string Prompt, [In, Out, Optional, DefaultParameterValue(VBA.VbMsgBoxStyle.vbOKOnly)] ref VBA.VbMsgBoxStyle Buttons, [In, Out, Optional, DefaultParameterValue("NSS"), MarshalAs(UnmanagedType.BStr)] ref string Title);

		[DispId(1745027084)]
		public virtual extern bool Metric {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027084)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027084)]
			set;
		}

		[DispId(1745027083)]
		public virtual extern bool Alias {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027083)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027083)]
			set;
		}

		[DispId(1745027082)]
		public virtual extern short AnalysisType {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027082)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027082)]
			set;
		}

		[DispId(1745027081)]
		public virtual extern bool VarLog {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027081)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027081)]
			set;
		}

		[DispId(1745027080)]
		public virtual extern string Name {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027080)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027080)]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027079)]
		public virtual extern string UserName {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027079)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027079)]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027078)]
		public virtual extern int CurrentRuralScenario {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027078)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027078)]
			set;
		}

		[DispId(1745027077)]
		public virtual extern int CurrentUrbanScenario {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027077)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027077)]
			set;
		}

		[DispId(1745027076)]
		public virtual extern string XML {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027076)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027076)]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		[DispId(1745027075)]
		public virtual extern string filename {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027075)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027075)]
			[param: MarshalAs(UnmanagedType.BStr)]
			set;
		}

		/// <summary>
		/// filename goes in and comes out as a BSTR reference. A caller who passes a variable may
		/// find it changed after the call.
		/// </summary>
		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809363)]
		public virtual extern void LoadNSSdatabase([In, Out, MarshalAs(UnmanagedType.BStr)] ref string filename);

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809364)]
		public virtual extern void Clear();

		[MethodImpl(MethodImplOptions.InternalCall)]
		[DispId(1610809365)]
		[return: MarshalAs(UnmanagedType.BStr)]
		public virtual extern string Report();
	}
}
