/*
 * Turns connection descriptions into Workspace wrappers around ArcObjects IWorkspace objects, and
 * converts ArcObjects objects to and from XML. Each factory method switches on the parameters'
 * Type and returns null for kinds it does not handle. Create and Open go through ArcObjects
 * workspace factories, then pass the resulting IWorkspace to the wrapping CreateWorkspace
 * overload.
 */
using System;
using System.Runtime.InteropServices;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using System.IO;
using Path = System.IO.Path;
using ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces.ConnectionParams;
namespace ESRI.PRIREFEN.GISXDE.ArcGISCommun.Workspaces
{
	public class WSFactory
	{
		/// <summary>
		/// Casts the parameters to the class matching Type, so a mismatched object throws
		/// InvalidCastException; kinds without a case, such as Shapefile or Unknown, yield null.
		/// </summary>
		public static Workspace CreateWorkspace(WSConnectionParams WSConnParams)
		{
           switch (WSConnParams.Type)
           {
               case Enumerations.WorkspaceType.Access:
                   return new AccessWorkspace((AccessWSCParams)WSConnParams);
               case Enumerations.WorkspaceType.Geodatabase:
                   return new GDBWorkspace((GDBWSParams)WSConnParams);
               case  Enumerations.WorkspaceType.Entreprise_Connection_File:
                   return new ESDEWorkspace((EntConFileParams)WSConnParams);
               default:
                   return null;
               
           }
		}
		public static Workspace CreateWorkspace(IWorkspace ws)
		{
            // A null COM workspace gives a null wrapper rather than an empty one.
            if (ws == null)
                return null;
			Workspace esriWS = new Workspace();
			esriWS.IWorkspace =ws;
			return esriWS;
		}
        public static Workspace Create(WSConnectionParams conParams)
        {
            IWorkspaceName ipWSName = null;
            IName ipName = null;
            switch (conParams.Type)
            {
                case Enumerations.WorkspaceType.Geodatabase:
                    GDBWSParams gdbParms = (GDBWSParams)conParams;
                    IWorkspaceFactory gdbWSFactory = new ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass();
                    // Location is split into parent folder and name, e.g. C:\data\city.gdb gives
                    // C:\data and city.gdb, because the factory creates the geodatabase inside a
                    // folder.
                    string parentPath = Path.GetDirectoryName(gdbParms.Location);
                    string gdbName = Path.GetFileName(gdbParms.Location);
                    ipWSName = gdbWSFactory.Create(parentPath, gdbName, null, 0); 
                    ipName = (IName)ipWSName;
                    IWorkspace ipWS = (IWorkspace)ipName.Open();
                    // Drops the name and factory references, then forces a collection and waits
                    // for finalizers, so these COM objects are let go before the opened workspace
                    // is wrapped.
                    Marshal.ReleaseComObject(ipName);
                    ipName = null;
                    Marshal.ReleaseComObject(ipWSName);
                    ipWSName = null;
                    Marshal.ReleaseComObject(gdbWSFactory);
                    gdbWSFactory = null;
                    GC.Collect();
                    GC.WaitForPendingFinalizers();
                    return  CreateWorkspace(ipWS);
                default:
                    return null;
            }
        }

		public static Workspace Open(WSConnectionParams conParams)
		{
            // Only file geodatabases and Access files are opened here, both from Location with
            // window handle 0; enterprise and other kinds return null.
            switch (conParams.Type)
            {
                case Enumerations.WorkspaceType.Geodatabase:
                    IWorkspaceFactory2 gdbWSFactory = new ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass();
                    IWorkspace ipWS = gdbWSFactory.OpenFromFile(conParams.Location, 0); return CreateWorkspace(ipWS);
                case Enumerations.WorkspaceType.Access:
                    IWorkspaceFactory2 accWSFactory =new ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass ();
                    IWorkspace ipAccWS = accWSFactory.OpenFromFile(conParams.Location, 0); 
                    return CreateWorkspace(ipAccWS);
                default:
                    return null;
            }
		}

	 

		
        #region ESRI Serialize/Deserialize
		public static string SerializeAO(object obj ,bool useBinGeometry)
		{
			IXMLWriter xw = new XMLWriterClass();
			IXMLStream xs = new XMLStreamClass();
            IXMLFlags xmlflags =null;
			IXMLSerializer serializer = new XMLSerializerClass();
            
            xw.WriteTo((IStream)xs);
            // Without the flag, null flags are passed; with it, XMLBinary asks for geometry in
            // binary form.
            if (useBinGeometry)
            {
                xmlflags = new XMLFlagsClass();
                xmlflags.SetFlag("XMLBinary", true);
            }
            
			serializer.WriteObject(xw, null, xmlflags, "", "", obj);
			// The in-memory stream is returned as one string, readable by DeserializeAO.
			return xs.SaveToString();
		}
		public static IGeometry DeserializeAO(string sXml)
		{
			IXMLReader xr = new XMLReaderClass();
			IXMLStream xs = new XMLStreamClass();
			IXMLSerializer serializer = new XMLSerializerClass();
			xs.LoadFromString(sXml);
			xr.ReadFrom((IStream)xs);
            // XMLBinary is always set here, and the result is cast to IGeometry, so XML holding a
            // non-geometry object throws on the cast.
            IXMLFlags xmlflags = new XMLFlagsClass();
            xmlflags.SetFlag("XMLBinary", true);
			return  (IGeometry) serializer.ReadObject(xr, null, xmlflags); 
		}
        public static IGeometry DeserializeAO( ref Byte[] data)
        {
            IXMLReader xr = new XMLReaderClass();
            IXMLStream xs = new XMLStreamClass();
            IXMLSerializer serializer = new XMLSerializerClass();
            // Same steps as the string overload, but the stream is loaded from raw bytes.
            xs.LoadFromBytes(ref data);
            xr.ReadFrom((IStream)xs);
            IXMLFlags xmlflags = new XMLFlagsClass();
            xmlflags.SetFlag("XMLBinary", true);
            return (IGeometry)serializer.ReadObject(xr, null, xmlflags);
        }
        #endregion
	}
   
}
