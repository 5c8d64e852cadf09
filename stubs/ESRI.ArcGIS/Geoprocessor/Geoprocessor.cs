// Stand-in for the host's type ESRI.ArcGIS.Geoprocessor.Geoprocessor.
using System;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

namespace ESRI.ArcGIS.Geoprocessor
{
    /// <summary>The managed geoprocessor: hands a tool to the stand-in's GeoProcessor, where the host's tools are not available.</summary>
    public class Geoprocessor
    {
        private readonly ESRI.ArcGIS.Geoprocessing.GeoProcessor gp = new ESRI.ArcGIS.Geoprocessing.GeoProcessor();
        public bool OverwriteOutput { get { return gp.OverwriteOutput; } set { gp.OverwriteOutput = value; } }
        public object Execute(string name, IVariantArray parameters, ITrackCancel trackCancel) { return gp.Execute(name, parameters, trackCancel); }
    }
}
