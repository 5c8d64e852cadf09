/*
 * Declares the dual COM interface for the project object that nssProjectClass implements. Member
 * order fixes the vtable: after the standard IUnknown and IDispatch slots, each method, and each
 * property's get accessor followed by its set accessor, takes the next slot in turn. Inserting or
 * moving a member therefore breaks early-bound callers of the COM type.
 */
namespace libStreamstatsDB {

	using System;
	using System.Runtime.InteropServices;

	[Guid("4BE68534-A5A5-4361-AAAB-D3F0C42B37C6")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface _nssProject {
		
		[DispId(1610809361)]
		void RaiseEdited();

		/// Return Type: VbMsgBoxResult->VBA.VbMsgBoxResult
		///Prompt: BSTR*
		///Buttons: VbMsgBoxStyle*
		///Title: BSTR*
		[DispId(1610809362)]
		VBA.VbMsgBoxResult UserMessage([In, Out, MarshalAs(UnmanagedType.BStr)] ref string Prompt, [In, Out, Optional, DefaultParameterValue(VBA.VbMsgBoxStyle.vbOKOnly)] ref VBA.VbMsgBoxStyle Buttons, [In, Out, Optional, DefaultParameterValue("NSS"), MarshalAs(UnmanagedType.BStr)] ref string Title);

		[DispId(1745027084)]
		bool Metric {
			[DispId(1745027084)]
			get;
			[DispId(1745027084)]
			set;
		}

		[DispId(1745027083)]
		bool Alias {
			[DispId(1745027083)]
			get;
			[DispId(1745027083)]
			set;
		}

		[DispId(1745027082)]
		short AnalysisType {
			[DispId(1745027082)]
			get;
			[DispId(1745027082)]
			set;
		}

		[DispId(1745027081)]
		bool VarLog {
			[DispId(1745027081)]
			get;
			[DispId(1745027081)]
			set;
		}

		[DispId(1745027080)]
		string Name {
			[DispId(1745027080)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			// Only the getter carries an explicit BSTR attribute. String parameters on COM
			// interfaces default to BSTR, so the setter marshals the same way.
			[DispId(1745027080)]
			set;
		}

		[DispId(1745027079)]
		string UserName {
			[DispId(1745027079)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[DispId(1745027079)]
			set;
		}

		[DispId(1745027078)]
		int CurrentRuralScenario {
			[DispId(1745027078)]
			get;
			[DispId(1745027078)]
			set;
		}

		[DispId(1745027077)]
		int CurrentUrbanScenario {
			[DispId(1745027077)]
			get;
			[DispId(1745027077)]
			set;
		}

		[DispId(1745027076)]
		string XML {
			[DispId(1745027076)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[DispId(1745027076)]
			set;
		}

		[DispId(1745027075)]
		string filename {
			[DispId(1745027075)]
			[return: MarshalAs(UnmanagedType.BStr)]
			get;
			[DispId(1745027075)]
			set;
		}

		/// <summary>
		/// The parameter shares its name with the filename property, but it is a separate value
		/// passed by reference.
		/// </summary>
		[DispId(1610809363)]
		void LoadNSSdatabase([In, Out, MarshalAs(UnmanagedType.BStr)] ref string filename);

		[DispId(1610809364)]
		void Clear();

		/// Return Type: BSTR
		[DispId(1610809365)]
		[return: MarshalAs(UnmanagedType.BStr)]
		string Report();
	}
}
