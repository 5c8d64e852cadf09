/*
 * Kinds of workspace a connection can describe; WSFactory builds some and returns null for the
 * others.
 */
namespace ESRI.PRIREFEN.GISXDE.ArcGISCommun
{
    public class Enumerations
    {
        public enum WorkspaceType
        {
            Access,
            Geodatabase,
            Entreprise_Connection_File,
            Entreprise_Property_Set,
            Shapefile,
            Coverage,
            Unknown
        }
        public Enumerations()
	{
	}
    }
}
