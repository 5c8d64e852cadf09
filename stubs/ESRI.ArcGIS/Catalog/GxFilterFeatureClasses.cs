// Stand-in for the host's ESRI.ArcGIS.Catalog.GxFilterFeatureClasses: the browse filter for feature classes.
namespace ESRI.ArcGIS.Catalog
{
    public class GxFilterFeatureClasses : IGxObjectFilter
    {
        public string Name { get { return "Feature classes"; } }
        public string Description { get { return "Feature classes"; } }
        public bool CanChooseObject(IGxObject @object, ref esriDoubleClickResult result) { return @object != null; }
        /// <summary>
        /// Shows every object, where ArcObjects shows only feature classes and their containers.
        /// </summary>
        public bool CanDisplayObject(IGxObject @object) { return true; }
        public bool CanSaveObject(IGxObject Location, string newObjectName, ref bool objectAlreadyExists) { return false; }
    }
}
