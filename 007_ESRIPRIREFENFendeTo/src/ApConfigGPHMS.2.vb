' Holds string constants for GeoHMS geoprocessing tools: environment names, a help file name, a
' lookup name, category labels, and a pair of internal name and display name for each tool.
' Callers read these shared constants, and the constructor only runs the parameterless constructor
' of ApConfigGP.
Option Strict Off
Imports System
Imports System.Configuration
Imports System.Linq

Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework


Public Class ApConfigGPHMS
    Inherits ApConfigGP

    '' Constants used for GeoHMS
    Public Const K_ENVNAME_GEOHMSDOCUMENT As String = "geohmsdocument"
    ''' <summary>
    ''' The two environment names are plain keys. Nothing in this class reads or writes environments
    ''' under them.
    ''' </summary>
    Public Const K_ENVNAME_GEOHMSPROJECTNAME As String = "geohmsprojectname"
    ''' <summary>
    ''' Names a compiled help file. Nothing here builds a path to it, so any location is resolved by
    ''' the code that uses the name.
    ''' </summary>
    Public Const K_GEOHMSGP_HELPFILENAME As String = "Geo_HMS_toc.chm"

    ''' <summary>
    ''' A lookup name whose value is written differently from the other identifiers here: "CNLookUp"
    ''' has an upper-case U.
    ''' </summary>
    Public Const LN_CNLOOKUP As String = "CNLookUp"

    ''' <summary>
    ''' These configuration constants have no As clause, unlike the tool constants below. They hold
    ''' string literals.
    ''' </summary>
    Public Const K_GPNEWGEOHMSCONFIG_NAME = "CreateGeoHMSConfig"
    Public Const K_GPNEWGEOHMSCONFIG_DISPLAYNAME = "Create GeoHMS Configuration"

    Public Const K_GPOPENGEOHMSCONFIG_NAME = "OpenGeoHMSConfig"
    Public Const K_GPOPENGEOHMSCONFIG_DISPLAYNAME = "Open GeoHMS Configuration"

    '' Constants used across the toolset
    Public Const K_CAT_GEOHMSSETUP As String = "GeoHMS Setup"

    '' Constants used to name GeoHMS tools and corresponding method names
    Public Const K_GEOHMS_RIVERLENGTH_NAME As String = "RiverLength"
    ''' <summary>
    ''' Each tool has a _NAME value with no spaces and a _DISPLAYNAME value with spaces, which the
    ''' user sees. Changing a _NAME value changes the identifier that callers match on.
    ''' </summary>
    Public Const K_GEOHMS_RIVERLENGTH_DISPLAYNAME As String = "River Length"
    ''' <summary>
    ''' The category labels sit among the tool constants. This class does not assign any tool to a
    ''' category.
    ''' </summary>
    Public Const K_CAT_BASINCHARACTERISTICS As String = "Basin Characteristics"
    Public Const K_CAT_HYDROLOGICPARAMETERS As String = "Hydrologic Parameters"
    Public Const K_CAT_GEOHMSUTILITY As String = "Utility"


    Public Const K_GEOHMS_RIVERSLOPE_NAME As String = "RiverSlope"
    Public Const K_GEOHMS_RIVERSLOPE_DISPLAYNAME As String = "River Slope"

    Public Const K_GEOHMS_BASINSLOPE_NAME As String = "BasinSlope"
    Public Const K_GEOHMS_BASINSLOPE_DISPLAYNAME As String = "Basin Slope"

    Public Const K_GEOHMS_LONGESTFLOWPATH_NAME As String = "LongestFlowpath"
    Public Const K_GEOHMS_LONGESTFLOWPATH_DISPLAYNAME As String = "Longest Flowpath"

    Public Const K_GEOHMS_BASINCENTROID_NAME As String = "BasinCentroid"
    Public Const K_GEOHMS_BASINCENTROID_DISPLAYNAME As String = "Basin Centroid"

    Public Const K_GEOHMS_CENTROIDELEVATION_NAME As String = "CentroidElevation"
    Public Const K_GEOHMS_CENTROIDELEVATION_DISPLAYNAME As String = "Centroid Elevation"

    Public Const K_GEOHMS_CENTROIDALLONGESTFLOWPATH_NAME As String = "CentroidalLongestFlowpath"
    Public Const K_GEOHMS_CENTROIDALLONGESTFLOWPATH_DISPLAYNAME As String = "Centroidal Longest Flowpath"

    Public Const K_GEOHMS_SELECTHMSPROCESSES_NAME As String = "SelectHMSProcesses"
    Public Const K_GEOHMS_SELECTHMSPROCESSES_DISPLAYNAME As String = "Select HMS Processes"

    Public Const K_GEOHMS_RIVERAUTONAME_NAME As String = "RiverAutoName"
    Public Const K_GEOHMS_RIVERAUTONAME_DISPLAYNAME As String = "River Auto Name"

    Public Const K_GEOHMS_BASINAUTONAME_NAME As String = "BasinAutoName"
    Public Const K_GEOHMS_BASINAUTONAME_DISPLAYNAME As String = "Basin Auto Name"

    Public Const K_GEOHMS_GRIDCELLPROCESSING_NAME As String = "GridCellProcessing"
    Public Const K_GEOHMS_GRIDCELLPROCESSING_DISPLAYNAME As String = "Grid Cell Processing"

    Public Const K_GEOHMS_GENERATECNGRID_NAME As String = "GenerateCNGrid"
    Public Const K_GEOHMS_GENERATECNGRID_DISPLAYNAME As String = "Generate CN Grid"

    Public Const K_GEOHMS_GAGETHIESSENPOLYGON_NAME As String = "GageThiessenPolygon"
    Public Const K_GEOHMS_GAGETHIESSENPOLYGON_DISPLAYNAME As String = "GageThiessen Polygon"

    Public Const K_GEOHMS_ADDLATITUDELONGITUDE_NAME As String = "AddLatitudeLongitude"
    Public Const K_GEOHMS_ADDLATITUDELONGITUDE_DISPLAYNAME As String = "Add Latitude Longitude"

    ''' <summary>
    ''' The value reads "GenerateDSSfromASCIIGrid", which does not follow the word order of the
    ''' constant name. Callers must use this value, not the constant name, when matching.
    ''' </summary>
    Public Const K_GEOHMS_ASCIIGRIDTODSS_NAME As String = "GenerateDSSfromASCIIGrid"
    Public Const K_GEOHMS_ASCIIGRIDTODSS_DISPLAYNAME As String = "Generate DSS from ASCII Grid"

    Public Const K_GEOHMS_GENERATEASCIIGRID_NAME As String = "GenerateASCIIGrid"
    Public Const K_GEOHMS_GENERATEASCIIGRID_DISPLAYNAME As String = "Generate ASCII Grid"

    Public Const K_GEOHMS_SUBBASINPARAMETERS_FROMRASTER_NAME As String = "SubbasinParametersFromRaster"
    Public Const K_GEOHMS_SUBBASINPARAMETERS_FROMRASTER_DISPLAYNAME As String = "Subbasin Parameters From Raster"

    Public Const K_GEOHMS_SUBBASINPARAMETERS_FROMFEATURES_NAME As String = "SubbasinParametersFromFeatures"
    Public Const K_GEOHMS_SUBBASINPARAMETERS_FROMFEATURES_DISPLAYNAME As String = "Subbasin Parameters From Features"

    Public Const K_GEOHMS_FEATURETORASTER_NAME As String = "FeatureToRaster"
    Public Const K_GEOHMS_FEATURETORASTER_DISPLAYNAME As String = "Feature To Raster"


    ''' <summary>
    ''' The app argument is neither stored nor passed on. The base object is built the same way
    ''' whatever application is supplied.
    ''' </summary>
    Public Sub New(app As IApplication)
        MyBase.New()
    End Sub

End Class
