namespace ESRI.PRIREFEN.GISXDE.Config
{

    public class GXDEConstants
    {
        /// <summary>
        /// Default size of stack for thread executing GXDE export
        /// Default 256 kb, needs to be higher to allow very xslt exportion
        /// Currently 80 MB
        /// </summary>
        public const int ExportThreadDefaultStackSize = 80000000;

        public GXDEConstants()
        {
        }

        /// <summary>
        /// Defines Configuration Xml schema 
        /// Not intended to be used outside GXDE 
        /// </summary>
        public class TConfigXmlSchema
        {

            public TConfigXmlSchema()
            {
            }

            /// <summary>
            /// Gets the elements node Name
            /// </summary>
            public static string ElementsNodeName = "elements";
            /// <summary>
            /// Gets the element node Naeme
            /// </summary>
            public static string ElementNodeName = "element";

        }

        public class ConfigXmlSchema
        {
            public ConfigXmlSchema()
            {
            }

            #region XmlSchema

            /// <summary>
            /// Gets the root node Name
            /// </summary>
            public static string RootNodeName = "ROOT";
            public static string RootAttrName = "Name";

            /// <summary>
            /// Gets the workspace node Name
            /// </summary>
            public static string WorkspaceNodeName = "WORKSPACE";
            public static string WorkspaceAttrName = "Name";

            ///<summary>
            /// Gets the Access database node Name
            ///</summary>            
            public static string AccessDBNodeName = "ACCESS_DATABASE";
            public static string AccessDBAttrName = "Database_Location"; 

            ///<summary>
            /// Gets the File geodatabase node Name
            ///</summary>            
            public static string GeodatabaseNodeName = "GEODATABASE";
            public static string GDBAttrName = "Database_Location";


            /// <summary>
            /// Gets the Shapefile workspace node Name
            /// </summary>
            public static string ShapfileNodeName = "SHAPEFILE_WORKSPACE";
            public static string ShapefilePathAttrName = "Shapefile_Path";

            /// <summary>
            /// Gets the Coverage workspace node Name
            /// </summary>
            public static string CoverageNodeName = "COVERAGE_WORKSPACE";
            /// <summary>
            /// Has the same value as ShapefilePathAttrName, so coverage and shapefile workspaces
            /// read the same attribute.
            /// </summary>
            public static string CoveragePathAttrName = "Shapefile_Path";

            /// <summary>
            /// Gets the Enterprise geodatabase workspace node Name
            /// </summary>
            public static string EntrepriseSdeGDBNodeName = "ENTERPRISE_SDE_GEODATABASE";
            public static string EntGDBSdeFileAttrName = "Sde_Workspcace_File";

            /// <summary>
            /// Gets the Element node name
            /// </summary>
            public static string ElementNodeName = "ELEMENT";
            /// <summary>
            /// Gets element node name attribution
            /// </summary>
            public static string ElementAttrName = "Name";
            /// <summary>
            /// Gets origin node name attribution
            /// </summary>
            public static string ElementAttrOrigin = "Origin";
            /// <summary>
            /// Gets data source node name attribution
            /// </summary>
            public static string ElementAttrDataSource = "DataSource";
            /// <summary>
            /// Gets datasetname node name attribution
            /// </summary>
            public static string ElementAttrDatasetName = "DatasetName";
            /// <summary>
            /// Gets dataproperty node name attribution
            /// </summary>
            public static string ElementAttrDataProperty = "DataProperty";
            /// <summary>
            /// Gets identity node name attribution
            /// </summary>
            public static string ElementAttrIdentity = "Identity";
            /// <summary>
            /// Gets identity value node name attribution
            /// </summary>
            public static string ElementAttrIdentityValue = "IdentityValue";
            /// <summary>
            /// Gets datalocation node name attribution
            /// </summary>
            public static string ElementAttrDataLocation = "DataLocation";
            /// <summary>
            /// Gets target node name attribution
            /// </summary>
            public static string ELementAttrTarget = "Target";
            /// <summary>
            /// Gets entries node name attribution
            /// </summary>
            public static string ElementAttrEntries = "Entries";
            /// <summary>
            /// Gets decimal place node name attribution
            /// </summary>
            public static string ElementAttrDecimalPlace = "DecimalPlace";

            #endregion

            /// <summary>
            /// Selects the DatasetName attribute of every ELEMENT node in the configuration.
            /// </summary>
            public static string GetFeatureClassXpath = "//ELEMENT/@DatasetName";
        }


        public class GDEDataPropertiesXQueries
        {
            public GDEDataPropertiesXQueries()
            {
            }

            /// <summary>
            /// "?1" and "?2" are placeholders for the data property and data type names, to be
            /// replaced by the caller before the query is run.
            /// </summary>
            public static string DataPropertyLookUp = "<DataProperty>{for $s in /dataroot/GDEProperties where $s/DataProperty.Name ='?1'  and  $s/DataType.Name='?2' return $s/Location}</DataProperty>";
        }

        /// <summary>
        /// Builds the location XPath by replacing each '?' placeholder once. Each setter works only
        /// while its placeholder is still present, so a second call has no effect and a new
        /// instance is needed for every lookup.
        /// </summary>
        public class PropertyXpaths
        {
            public string LocationXpath = "//GDEDataProperties[./DataSource.Name='?'][./DataProperty.Name='?'][./DataType.Name='?'][./ShapeType.Name='?']/Location";


            public void SetDataSource(string sValue)
            {
                if (sValue == null)
                {
                    sValue = "";
                }

                // The value is inserted between single quotes without escaping, so a value
                // containing an apostrophe produces an invalid expression.
                LocationXpath = LocationXpath.Replace("DataSource.Name='?'", "DataSource.Name='" + sValue + "'");

                return;
            }

            public void SetDataProperty(string sValue)
            {
                if (sValue == null)
                {
                    sValue = "";
                }

                LocationXpath = LocationXpath.Replace("DataProperty.Name='?'", "DataProperty.Name='" + sValue + "'");

                return;
            }


            public void SetDataType(string sValue)
            {
                if (sValue == null)
                {
                    sValue = "";
                }

                LocationXpath = LocationXpath.Replace("DataType.Name='?'", "DataType.Name='" + sValue + "'");

                return;
            }

            public void SetShapeType(string sValue)
            {
                if (sValue == null)
                {
                    sValue = "";
                }

                // Lets a shape type of 'All', written in by a previous call, be replaced again,
                // which no other setter allows.
                if (this.LocationXpath.IndexOf("ShapeType.Name='All'") >= 0)
                {
                    LocationXpath = LocationXpath.Replace("ShapeType.Name='All'", "ShapeType.Name='" + sValue + "'");
                    return;
                }

                LocationXpath = LocationXpath.Replace("ShapeType.Name='?'", "ShapeType.Name='" + sValue + "'");

                return;
            }
        }


        /// <summary>
        /// Tagged strings where GXDE will use in export configuration file and xml data
        /// </summary>
        public class XMLNameSpace
        {
            public XMLNameSpace()
            {
            }

            /// <summary>
            /// Esri ArcGIS NameSpace
            /// </summary>
            public static string esriNS = "http://www.esri.com/schemas/ArcGIS/9.3";
            /// <summary>
            /// W3C XSI NameSpace
            /// </summary>
            public static string xsiNS = "http://www.w3.org/2001/XMLSchema-instance";
            /// <summary>
            /// W3C xsd nameSpace
            /// </summary>
            public static string xsNS = "http://www.w3.org/2001/XMLSchema";

        }

    }
}
