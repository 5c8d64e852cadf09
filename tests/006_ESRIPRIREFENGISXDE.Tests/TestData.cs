/*
 * Builds a throwaway fixture for the exporter tests: a temp folder named with a fresh GUID, a file
 * geodatabase src.gdb in it, and a roads feature class. The feature class has a polyline Shape and
 * a 20-character NAME field, holding Main from (0,0) to (10,5) and Side from (2,3) to (4,9). It
 * then writes config.xml, which names that geodatabase Workspace1 and maps roads to FEATURECLASS
 * with Name, ShapeType and Records attributes, and one RECORD per feature carrying NAME and SHAPE.
 * Dispose deletes the whole folder.
 */
using System;
using System.IO;
using Path = System.IO.Path;
using ESRI.ArcGIS.DataSourcesGDB;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;

namespace GISXDE.Tests
{
    /// <summary>A temporary folder with a source workspace (roads: two polylines with a NAME) and an export configuration for it.</summary>
    public sealed class TestData : IDisposable
    {
        /// <summary>
        /// A new GUID for each instance keeps the fixtures of different tests in separate folders.
        /// </summary>
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "gxde" + Guid.NewGuid().ToString("N"));
        public string Source { get { return Path.Combine(Dir, "src.gdb"); } }
        public string Config { get { return Path.Combine(Dir, "config.xml"); } }

        public TestData()
        {
            Directory.CreateDirectory(Dir);
            // Create returns a name object, and opening it yields the workspace.
            var ws = (IWorkspace)((IName)new FileGDBWorkspaceFactoryClass().Create(Dir, "src.gdb", null, 0)).Open();
            IFieldsEdit fields = new FieldsClass();
            IGeometryDefEdit gd = new GeometryDefClass();
            gd.GeometryType_2 = esriGeometryType.esriGeometryPolyline;
            IFieldEdit shape = new FieldClass();
            // The geometry definition limits Shape to polylines and is attached before the field
            // is added.
            shape.Name_2 = "Shape"; shape.Type_2 = esriFieldType.esriFieldTypeGeometry; shape.GeometryDef_2 = (IGeometryDef)gd;
            fields.AddField(shape);
            IFieldEdit name = new FieldClass();
            name.Name_2 = "NAME"; name.Type_2 = esriFieldType.esriFieldTypeString; name.Length_2 = 20;
            fields.AddField(name);
            IFeatureClass fc = ((IFeatureWorkspace)ws).CreateFeatureClass("roads", fields, null, null, esriFeatureType.esriFTSimple, "Shape", "");
            AddRoad(fc, "Main", 0, 0, 10, 5);
            AddRoad(fc, "Side", 2, 3, 4, 9);
            // Tests edit this text with string Replace on "<ROOT Name='GXDEDATA'>", "<ELEMENT
            // Name='NAME' " and "<ELEMENT Name='SHAPE' ", so those substrings must stay exactly as
            // written.
            File.WriteAllText(Config,
                "<ROOT Name='GXDEDATA'><WORKSPACE Name='Workspace1'><GEODATABASE Database_Location='" + Source + "'/></WORKSPACE>" +
                "<ELEMENT Name='FEATURECLASS' DataLocation='Workspace1' DatasetName='roads'>" +
                "<ELEMENT Name='Name' Target='Attribute' Origin='Schema' DataSource='DataElement' DataProperty='Name'/>" +
                "<ELEMENT Name='ShapeType' Target='Attribute' Origin='Schema' DataSource='DataElement' DataProperty='ShapeType'/>" +
                "<ELEMENT Name='Records' Target='Attribute' Origin='Data' DataSource='Records' DataProperty='Count'/>" +
                "<ELEMENT Name='RECORD'>" +
                "<ELEMENT Name='NAME' Origin='Data' DataSource='Value' DataProperty='Value' Identity='FieldName' IdentityValue='NAME'/>" +
                "<ELEMENT Name='SHAPE' Origin='Data' DataSource='Shape' DataProperty='Geometry'/>" +
                "</ELEMENT></ELEMENT></ROOT>");
        }

        /// <summary>
        /// Builds a two-vertex polyline; passing Type.Missing for both the before and after
        /// arguments appends each point at the end.
        /// </summary>
        internal static IGeometry Line(double x1, double y1, double x2, double y2)
        {
            IPointCollection line = new PolylineClass();
            object missing = Type.Missing;
            IPoint p = new PointClass(); p.PutCoords(x1, y1); line.AddPoint(p, ref missing, ref missing);
            p = new PointClass(); p.PutCoords(x2, y2); line.AddPoint(p, ref missing, ref missing);
            return (IGeometry)line;
        }

        /// <summary>
        /// Each road is stored as soon as it is made, so Main is stored before Side; tests rely on
        /// this order when they call GetFeature(1) and GetFeature(2).
        /// </summary>
        static void AddRoad(IFeatureClass fc, string name, double x1, double y1, double x2, double y2)
        {
            IFeature f = fc.CreateFeature();
            f.Shape = Line(x1, y1, x2, y2);
            f[fc.FindField("NAME")] = name;
            f.Store();
        }

        /// <summary>
        /// An IOException, such as a file still held open, leaves the folder behind instead of
        /// failing the test.
        /// </summary>
        public void Dispose() { try { Directory.Delete(Dir, true); } catch (IOException) { } }
    }
}
