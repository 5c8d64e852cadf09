// Stand-in for the host's ESRI.ArcGIS.Catalog.GxFilterDatasets: the browse filter for datasets.
namespace ESRI.ArcGIS.Catalog
{
    public class GxFilterDatasets : IGxObjectFilter
    {
        public string Name { get { return "Datasets"; } }
        public string Description { get { return "Datasets"; } }
        public bool CanChooseObject(IGxObject @object, ref esriDoubleClickResult result) { return @object != null; }
        /// <summary>
        /// Shows every object, where ArcObjects shows only datasets and their containers.
        /// </summary>
        public bool CanDisplayObject(IGxObject @object) { return true; }
        public bool CanSaveObject(IGxObject Location, string newObjectName, ref bool objectAlreadyExists) { return false; }
    }
}
