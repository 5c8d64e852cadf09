namespace ESRI.PRIREFEN.GISXDE.Config
{
    /// <summary>
    /// GDE Shape Type
    /// </summary>
    public enum GDEShapeType
    {
        /// <summary>
        /// Point
        /// </summary>
        Point,
        /// <summary>
        /// Polyline
        /// </summary>
        Polyline,
        /// <summary>
        /// Polygon
        /// </summary>
        Polygon,
        /// <summary>
        /// Unknown
        /// </summary>
        Unknown,
    }

    /// <summary>
    /// GDE workspace type
    /// </summary>
    public enum GDEWorkspaceType
    {
        /// <summary>
        /// Access database
        /// </summary>
        Access,
        /// <summary>
        /// Geodatabase
        /// </summary>
        Geodatabase,
        /// <summary>
        /// Enterprise SDE database
        /// </summary>
        Entreprise_Connection_File,
        /// <summary>
        /// Enterprise SDE database
        /// </summary>
        Entreprise_Property_Set,
        /// <summary>
        /// Shapefile
        /// </summary>
        Shapefile,
        /// <summary>
        /// Coverage
        /// </summary>
        Coverage,
        /// <summary>
        /// Unknown workspace
        /// </summary>
        Unknown
    }

    /// <summary>
    /// GDE Element Category
    /// </summary>
    public enum GDEElementCategory
    {
        /// <summary>
        /// Schema
        /// </summary>
        Schema,
        /// <summary>
        /// Data
        /// </summary>
        Data,
        /// <summary>
        /// Unknown
        /// </summary>
        Unknown
    }

    /// <summary>
    /// GDE XPath Result Type
    /// </summary>
    public enum XPATHResultType
    {
        /// <summary>
        /// GDE Action
        /// </summary>
        GDEAction,
        /// <summary>
        /// Node Set
        /// </summary>
        NodeSet,
        /// <summary>
        /// Count
        /// </summary>
        Count,
        /// <summary>
        /// Unknown
        /// </summary>
        Unknown
    }

    /// <summary>
    /// GDE Action Type
    /// </summary>
    public enum GDEActionType
    {
        /// <summary>
        /// Map Extent
        /// </summary>
        MapExtent,
        /// <summary>
        /// Field Name
        /// </summary>
        FieldName,
        /// <summary>
        /// Unknown
        /// </summary>
        Unknown
    }
}
