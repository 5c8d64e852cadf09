// Stand-in for the host's type ESRI.ArcGIS.Geometry.SpatialReferenceEnvironment.
using System;
using System.IO;
using System.Runtime.InteropServices;

namespace ESRI.ArcGIS.Geometry
{
    /// <summary>Makes spatial references from .prj text or files and from a few well-known codes.</summary>
    [ProgId("esriGeometry.SpatialReferenceEnvironment")]
    public class SpatialReferenceEnvironment : ISpatialReferenceFactory3
    {
        private const string Wgs84 = "GEOGCS[\"GCS_WGS_1984\",DATUM[\"D_WGS_1984\",SPHEROID[\"WGS_1984\",6378137.0,298.257223563]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";
        private const string Nad83 = "GEOGCS[\"GCS_North_American_1983\",DATUM[\"D_North_American_1983\",SPHEROID[\"GRS_1980\",6378137.0,298.257222101]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";
        private const string Nad27 = "GEOGCS[\"GCS_North_American_1927\",DATUM[\"D_North_American_1927\",SPHEROID[\"Clarke_1866\",6378206.4,294.9786982]],PRIMEM[\"Greenwich\",0.0],UNIT[\"Degree\",0.0174532925199433]]";

        /// <summary>The spatial reference that a .prj text describes (projected, geographic or unknown).</summary>
        public static ISpatialReference FromText(string prj)
        {
            prj = (prj ?? "").Trim();
            SpatialReferenceBase sr;
            if (prj.StartsWith("PROJCS", StringComparison.OrdinalIgnoreCase)) sr = new ProjectedCoordinateSystem();
            else if (prj.StartsWith("GEOGCS", StringComparison.OrdinalIgnoreCase)) sr = new GeographicCoordinateSystem();
            else sr = new UnknownCoordinateSystem();
            sr.ImportFromESRISpatialReference(prj, out _);
            return sr;
        }
        public ISpatialReference CreateESRISpatialReferenceFromPRJFile(string prjFile)
        {
            if (!File.Exists(prjFile)) throw new COMException("The projection file " + prjFile + " does not exist.");
            return FromText(File.ReadAllText(prjFile));
        }
        public ISpatialReference CreateESRISpatialReferenceFromPRJ(string prj) { return FromText(prj); }
        public ISpatialReference CreateSpatialReference(int factoryCode)
        {
            // Only 4326, 4269 and 4267 become geographic here; any other code, even a geographic
            // one such as 4152, becomes a projected reference, unlike ArcObjects, which resolves
            // each valid code.
            if (factoryCode == 4326 || factoryCode == 4269 || factoryCode == 4267) return CreateGeographicCoordinateSystem(factoryCode);
            return CreateProjectedCoordinateSystem(factoryCode);
        }
        public IGeographicCoordinateSystem CreateGeographicCoordinateSystem(int gcsType)
        {
            string text = gcsType == 4326 ? Wgs84 : gcsType == 4269 ? Nad83 : gcsType == 4267 ? Nad27 : "";
            var g = new GeographicCoordinateSystem { FactoryCode = gcsType, Name = "GCS_" + gcsType };
            if (text != "") g.ImportFromESRISpatialReference(text, out _);
            return g;
        }
        public IProjectedCoordinateSystem CreateProjectedCoordinateSystem(int pcsType)
        {
            // Only name and code are set, so the text stays empty and CoordinateUnit and
            // GeographicCoordinateSystem come back blank; ArcObjects fills in the full definition
            // for a known code.
            return new ProjectedCoordinateSystem { FactoryCode = pcsType, Name = "PCS_" + pcsType };
        }
        public ILinearUnit CreateUnit(int unitType)
        {
            switch (unitType)
            {
                case 9002: return new LinearUnit { Name = "Foot", FactoryCode = 9002, MetersPerUnit = 0.3048 };
                case 9003: return new LinearUnit { Name = "Foot_US", FactoryCode = 9003, MetersPerUnit = 1200.0 / 3937.0 };
                case 9036: return new LinearUnit { Name = "Kilometer", FactoryCode = 9036, MetersPerUnit = 1000 };
            }
            // Any other code, including 9001 for meter, gives a blank unit here, while ArcObjects
            // builds the matching unit.
            return new LinearUnit();
        }
        /// <summary>
        /// Always null here; ArcObjects returns a geographic transformation object.
        /// </summary>
        public object CreateGeoTransformation(int gtType) { return null; }
        /// <summary>Writes the spatial reference's .prj text (its ESRI well-known text) to the file.</summary>
        public void ExportESRISpatialReferenceInfoToPRJFile(string prjFile, ISpatialReferenceInfo spatialReferenceInfo)
        {
            string text; int n;
            ((IESRISpatialReferenceGEN)spatialReferenceInfo).ExportToESRISpatialReference(out text, out n);
            File.WriteAllText(prjFile, text);
        }
    }
}
