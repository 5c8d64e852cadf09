// Stand-in for the host's ESRI.ArcGIS.Geoprocessing.GPFunctionNameClass: the name of a function a factory hands out: keeps its name, category and factory.
using ESRI.ArcGIS.Geodatabase;

namespace ESRI.ArcGIS.Geoprocessing
{
    public class GPFunctionNameClass : IGPFunctionName, ESRI.ArcGIS.Geodatabase.IGPName, ESRI.ArcGIS.esriSystem.IName
    {
        public string Name { get; set; }
        public string Category { get; set; }
        public string DisplayName { get; set; }
        public string Description { get; set; }
        public IGPFunctionFactory Factory { get; set; }
        public string MinimumProduct { get; set; }
        // As a name object: its text is the function name, and opening it makes the function through its factory.
        public string NameString { get { return Name; } set { Name = value; } }
        public object Open() { return Factory == null ? null : Factory.GetFunction(Name); }
    }
}
