''' <summary>
''' Members of ApConfig that its other pieces use but that no piece declared (the same names as in
''' the ApConfig of the parts built on this library).
''' </summary>
Partial Public Class ApConfig
    ''' <summary>The default configuration file, loaded when no other file is named.</summary>
    Public Const XML_CONFIG As String = "ArcHydroTools.xml"

    ''' <summary>The debug level bit that part 003 tests before logging its profile points.</summary>
    Public Enum LogSeverity
        Debug = 4
    End Enum

    ''' <summary>The node name of the configuration loaded last; read and set through ConfigNodeName.</summary>
    Protected Shared m_ConfigNodeName As String = ""

    ''' <summary>Layer, field and key names used by the ApConfig pieces.</summary>
    Public Const FN_LayerName As String = "LayerName"
    Public Const FN_IsValid As String = "IsValid"
    Public Const FN_ValidCount As String = "ValidCount"
    Public Const LN_FUNCTIONALPATCH As String = "FunctionalPatch"
    Public Const LN_FITGRID As String = "FITGRID"
    Public Const LN_EFMUnitPATCH As String = "EFMHD"
    Public Const LN_EFMHD As String = "EFMHD"
    Public Const LN_EFMCENTROID As String = "EFMCENTROID"
    Public Const LN_GLOBALWATERSHEDPOINT As String = "GlobalWatershedPoint"
    Public Const LN_WATERSHEDPOINT As String = "WatershedPoint"
    Public Const LN_THIESSENPOLY As String = "ThiessenPoly"
    Public Const FN_NEXTDOWNID As String = "NEXTDOWNID"
    Public Const FN_GRIDID As String = "GRIDID"
    Public Const FN_GRIDCODE As String = "gridcode"
    Public Const FN_RIVERORDER As String = "RIVERORDER"
    Public Const FN_FROM_NODE As String = "FROM_NODE"
    Public Const FN_TO_NODE As String = "TO_NODE"
    Public Const FN_LEFT_FID As String = "LEFT_FID"
    Public Const FN_RIGHT_FID As String = "RIGHT_FID"
    Public Const FN_ORIG_FID As String = "ORIG_FID"
    Public Const FN_OMITUP As String = "OMITUP"
    Public Const FN_HUCFIELD As String = "Name"
    Public Const K_FN_INDEX As String = "_Index"
    Public Const K_WSHRELATEDPARAMS As String = "RelatedParams"
    Public Const K_POURWSh As String = "POURWSH"
    Public Const K_POURPNT As String = "POURPNT"
    Public Const AK_DEBUG As String = "ApDebug"

    ''' <summary>The folder of the running program, found once by the ApConfig piece that reads it.</summary>
    Private Shared mExePath As String

    ''' <summary>The shared logger behind pApLogger, made by CreateApLogger.</summary>
    Shared mApLogger As ApLogger

    ''' <summary>
    ''' Quality-control flags written on stream lines. Values are powers of two, so several checks
    ''' combine with Or and are tested with And.
    ''' </summary>
    Public Enum RiverQC
        VerticesWithinCell = 1
        SegmentLTCellSize = 2
        LinesParallelOrX = 4
        OutletLinesTooShort = 8
        StreamsCloseToEdge = 16
        SimpleLineMergedIn = 32
        UpStreamLineRemoved = 64
        DownStreamLineRemoved = 128
    End Enum

    ''' <summary>One run of the optimal search: the feature class it made, its radius and its best count and sum.</summary>
    Public Structure EFMOPTRun
        Public MaxCnt As Integer
        Public MaxSum As Double
        Public Radius As Double
        Public FCBest As ESRI.ArcGIS.Geodatabase.IFeatureClass
    End Structure

    ' Names part 010 uses: a point projected as ArcHydroOp.doProjection1 does it.
    Public Shared Function doProjection(ppoint As ESRI.ArcGIS.Geometry.IPoint, ipToSpRef As ESRI.ArcGIS.Geometry.ISpatialReference, Optional ipFromSpRef As ESRI.ArcGIS.Geometry.ISpatialReference2 = Nothing, Optional FromProjText As String = "", Optional FromProjFileName As String = "") As ESRI.ArcGIS.Geometry.IPoint
        Return ArcHydroOp.doProjection1(ppoint, ipToSpRef, ipFromSpRef, FromProjText, FromProjFileName)
    End Function

    ' Names part 013 uses: whether the layer form lets the user pick layers, and how many.
    Public Enum eAllowLayerSelection
        No = 0
        Yes = -1
    End Enum
    Public Enum eLayerselection
        SingleLayerSelection = 0
        MultipleLayerSelection = 1
    End Enum
End Class
