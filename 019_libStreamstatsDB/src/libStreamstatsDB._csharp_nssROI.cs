/*
 * Exposes a COM object that holds a database reference and a Stations collection, and offers
 * PopulateStations. The dual interface _nssROI fixes the vtable layout and the DispIds.
 * nssROIClass is the creatable ComImport class, and its extern members forward every call to the
 * registered COM object. The collection type comes from the FColl library.
 */
namespace libStreamstatsDB {

	using System;
	using System.Runtime.InteropServices;
	using System.Runtime.CompilerServices;
	using FColl;

	[Guid("7A953674-5B97-4C7D-A793-6F07EE92E924")]
	[InterfaceType(ComInterfaceType.InterfaceIsDual)]
	public interface _nssROI {
		
		[DispId(1745027079)]
		[return: MarshalAs(UnmanagedType.Interface)]
		nssDatabase DB {
			[DispId(1745027079)]
			get;
			[DispId(1745027079)]
			set;
		}

		/// <summary>
		/// The setter is declared before the getter. Accessor order sets the order of the vtable
		/// slots, so swapping the two would misroute early-bound calls.
		/// </summary>
		[DispId(1745027073)]
		[return: MarshalAs(UnmanagedType.Interface)]
		FastCollection Stations {
			[DispId(1745027073)]
			set;
			[DispId(1745027073)]
			get;
		}

		[DispId(1610809354)]
		void PopulateStations();
	}

	[ComImport]
	[ClassInterface(ClassInterfaceType.None)]
	[Guid("A7DA3A37-E3A0-4F0D-89BF-75FA23F4C813")]
	[TypeLibType(TypeLibTypeFlags.FCanCreate)]
	public class nssROIClass : _nssROI, nssROI {

		[DispId(1745027079)]
		public virtual extern nssDatabase DB {
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027079)]
			[return: MarshalAs(UnmanagedType.Interface)]
			get;
			[MethodImpl(MethodImplOptions.InternalCall)]
			[DispId(1745027079)]
			[param: MarshalAs(UnmanagedType.Interface)]
			set;
		}

		[DispId(1745027073)]
		public virtual extern FastCollection Stations {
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
		[DispId(1610809354)]
		public virtual extern void PopulateStations();
	}
}
