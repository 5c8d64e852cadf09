' The names of the configuration file, its node prefix and default node, and of the Arc Hydro
' and GeoHMS tools and layers, that the terrain and centroid commands hand to the toolbox and copy
' into the project configuration.
Public Module ApDbVer6
    ' the configuration the commands load (beside the dll) and its node names
    Public Const C_ApDefConFileName As String = "BrinoDor.xml"
    Public Const C_ApConfigNode_prefix As String = "Ap"
    Public Const C_ApConfigNode_Default As String = "GeoHMSConfig"

    ' tool names, qualified by a toolbox alias (DataType) as Name_alias
    Public Const C_TOOL_CATCHMENT_GRID_DELINCATION As String = "CatchmentGridDelineation"
    Public Const C_TOOL_CATCHMENT_POLY_PROCESSING As String = "CatchmentPolyProcessing"
    Public Const C_TOOL_CENTROID_ELEVATION As String = "CentroidElevation"
    Public Const C_TOOL_CENTROIDAL_FLOW_PATH As String = "CentroidalLongestFlowpath"

    ' layer tag names of the tools' outputs
    Public Const C_FILE_LINK_GRID As String = "LinkGrid"
    Public Const C_FILE_FLOW_DIR_GRID As String = "FlowDirGrid"
    Public Const C_FILE_CATCHMENT_GRID As String = "CatchmentGrid"
    Public Const C_CATCHMENT_FEATURE_NAME As String = "Catchment"

    ''' <summary>The toolbox aliases: Arc Hydro's and this part's (GPFunctionFactoryGeoHMS.Alias).</summary>
    Public Class DataType
        Public Const DATA_ARCHYDRO As String = "archydro"
        Public Const DATA_GEOHMS As String = "geohms"
    End Class
End Module
