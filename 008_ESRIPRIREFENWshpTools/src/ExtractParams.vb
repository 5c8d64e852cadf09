' Computes watershed parameters for one polygon. ExtParametersByPolyG first blanks every output
' field in cApFields. When the supporting data asks for standard parameters, it clips the zone
' raster to the polygon in a temporary raster workspace and builds a "zoneds" raster that is 1
' wherever the clip has data. It then hands that raster to the WshParam object stored for each
' required, non-default field, and those objects receive cApFields along with the polygon, the
' supporting data and the class-level bIgnoreNoData flag. GetConst is a separate lookup from
' E_Const values to the field, layer and tag names used by this tool set.
Option Strict Off
Option Explicit On

#Region "Imports"
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Data.OleDb
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApFramework.ApConfigBasic
Imports ESRI.PRIREFEN.ApFramework.ApConfigWork
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem.esriArcGISDll
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.ADF


#End Region

''' <summary>This extension is used to extract area and elevations based on polygon </summary>
<ComClass(ExtractParams.ClassId, ExtractParams.InterfaceId, ExtractParams.EventsId)>
<ProgId("ESRI.PRIREFEN.WSHPTools.ExtractParams")>
Partial Public Class ExtractParams

#Region "ClassID"

#Region "COM GUIDs"

    ''' <summary>
    ''' COM registration uses these GUIDs through the ComClass attribute, so changing any of them
    ''' makes existing registrations and COM clients stop finding the class.
    ''' </summary>
    Public Const ClassId As String = "d7022634-f06d-4fb4-8990-09c3c26141bd"
    Public Const InterfaceId As String = "2440a142-7176-4f1c-a794-dad033509142"
    Public Const EventsId As String = "3b611427-5405-47e0-9465-849989aada56"
#End Region

#End Region

#Region "Class constants"

    Private Const _ClassName As String = "ESRI.PRIREFEN.WshpTools.ExtractParams"

    ''' <summary>
    ''' Maps each E_Const member to its name string. Most come from the private constants below, and
    ''' a few are literals written in the Select. A value with no matching Case leaves ConstRet
    ''' unassigned, so the function returns Nothing.
    ''' </summary>
    Public Function GetConst(ByRef E_Value As E_Const) As String

        Dim ConstRet As String

        Select Case E_Value
            Case E_Const.AREAFLD : ConstRet = WSHAREAFLD
            Case E_Const.RELIEFFLD : ConstRet = WSHRELIEFFLD
            Case E_Const.SLOPEFLD : ConstRet = WSHSLOPEFLD
            Case E_Const.ELEVATIONFLD : ConstRet = WSHELEVATIONFLD
            Case E_Const.ELEVMAXFLD : ConstRet = WSHELEVMAXFLD
            Case E_Const.ELEVMINFLD : ConstRet = WSHELEVMINFLD
            Case E_Const.SLOPEGE30FLD : ConstRet = WSHSLOPEGE30FLD
            Case E_Const.SLOPEGE30NFLD : ConstRet = WSHSLOPEGE30NFLD
            Case E_Const.PARAMLYR : ConstRet = WSHPARAMLYR
            Case E_Const.DEMLYR : ConstRet = WSHDEMLYR
            Case E_Const.SLPLYR : ConstRet = WSHSLPLYR
            Case E_Const.ASPLYR : ConstRet = WSHASPLYR
            Case E_Const.SLP30NLYR : ConstRet = WSHSLP30NLYR
            Case E_Const.SLP30LYR : ConstRet = WSHSLP30LYR
            Case E_Const.RELATEDOIDS : ConstRet = WSHRELATEDOIDS
            Case E_Const.LESSTHAN : ConstRet = WSHLESSTHAN
            Case E_Const.GREATERTHAN : ConstRet = WSHGREATERTHAN
            Case E_Const.SLOPEVALUE : ConstRet = WSHSLOPEVALUE
            Case E_Const.LANDCOVER : ConstRet = WSHLANDCOVER
            Case E_Const.RAINFALL : ConstRet = WSHRAINFALL
            Case E_Const.RAINFALLFLD : ConstRet = "RAINFALL"
            Case E_Const.LANDCOVERFLD : ConstRet = "LANDCOVER"
            Case E_Const.IGNORENODATA : ConstRet = WSHIGNORENODATA
            Case E_Const.PARAMDELIMITER : ConstRet = "ParameterDelimiter"
            Case E_Const.e_SLOPETYPE : ConstRet = "SLOPETYPE"
            Case E_Const.e_UNIT2MILES : ConstRet = "UNIT2MILES"
            Case E_Const.e_ZFACTOR : ConstRet = "ZFACTOR"
        End Select

        Return ConstRet

    End Function


    ''' <summary>
    ''' Name strings returned by GetConst. The field names carry their units in the suffix (MI, FT,
    ''' PCT), and the layer names identify the DEM, slope, aspect and slope-threshold layers.
    ''' </summary>
    Private Const WSHAREAFLD As String = "AREA2MI", WSHRELIEFFLD As String = "RELIEFFT", WSHSLOPEFLD As String = "SLPPCT", WSHELEVATIONFLD As String = "ELEVFT", WSHSLOPEGE30FLD As String = "SLPPCT30", WSHSLOPEGE30NFLD As String = "SLPPCT30N", _
    WSHELEVMAXFLD As String = "ELEVMAXFT", WSHELEVMINFLD As String = "ELEVMINFT", WSHPARAMLYR As String = "DrainageArea", WSHDEMLYR As String = "RawDEM", WSHSLPLYR As String = "WshSlope", WSHASPLYR As String = "WSHASPECT", WSHSLP30LYR As String = "WshSlopeGE30", WSHSLP30NLYR As String = "WshSlopeGE30N", _
    WSHRELATEDOIDS As String = "RELATEDOIDS", WSHLESSTHAN As String = "LESSTHAN", WSHGREATERTHAN As String = "GREATERTHAN", WSHSLOPEVALUE As String = "SLOPEVALUE", WSHLANDCOVER As String = "WSHLANDCOVER", WSHRAINFALL As String = "WSHRAINFALL", WSHIGNORENODATA As String = "IGNORENODATA", WSHPARAMDELIMITER As String = "PARAMDELIMITER"
#End Region

    Private WithEvents ActiveViewEvents As Map

    Public bDrawPolys As Boolean
    ''' <summary>
    ''' Passed unchanged to every WshParam.Evaluate call made by ExtParametersByPolyG.
    ''' </summary>
    Public bIgnoreNoData As Boolean
    Public sWshParamDelimiter As String
    Private cPolys As dCollection
    Private pActiveView As IActiveView
    Private pDisplay As IDisplay
    Private s As String
    Private pFillSymbol As ISimpleFillSymbol
    Private pLSymbol As ISimpleLineSymbol
    Private cParamFields As List(Of String)
    Private Shared WithEvents pMap1 As Object
    ''' <summary>
    ''' When True, ExtParametersByPolyG never changes the mouse cursor, whatever the debug level is.
    ''' </summary>
    Public isArcGISServer As Boolean

    ''' <summary>
    ''' Extract Params for a polygon 
    ''' </summary>
    ''' <param name="pPoly">watershed polygon</param>
    ''' <param name="pZonalRaster">zone dataset</param>
    ''' <param name="cApFields">fields for watershed or stream meta data</param>
    ''' <param name="strMsg">returing error messages</param>
    ''' <param name="dWshParams">optional, while build watershed, go through dWshParams, while build gageotmpshd, ignore this for now</param>
    ''' <param name="dSupportingData">optional, while build watershed, go through dWshParams, while build gageotmpshd will check OPTIONALLOCATION on/off settings </param>
    ''' <param name="messages">diagnostics if not nothing</param>
    ''' <param name="pTmpWks">input temporary workspace or it will be reset in this function</param>
    ''' <param name="tempwshgeofullpath">the path to find the temporary dataset, only use in running arcgisserver, just in case</param>
    ''' <returns></returns>
    ''' <remarks>
    ''' not supporting the wshlandcover, due to master landcover is still class based.
    ''' </remarks>
    Public Function ExtParametersByPolyG(ByRef pPoly As IPolygon, ByRef pZonalRaster As IRaster, _
                                         ByRef cApFields As ApFields, _
                                     Optional ByRef strMsg As String = "", _
                                     Optional ByRef dWshParams As dCollection = Nothing, _
                                     Optional ByRef dSupportingData As dCollection = Nothing, _
                                     Optional ByRef messages As IGPMessages = Nothing, _
                                     Optional ByRef pTmpWks As IWorkspace = Nothing, _
                                     Optional ByVal tempwshgeofullpath As String = "") As Boolean
        'args = 0, pPoly (watershed polygon)
        '1 = pZonalRasterFileName
        '2 = cParamFields() in the following line RELATEDOIDS, WSHRAINFALL, WSHLANDCOVER, 
        '                           LESSTHAN[1], OR GREATERTHAN[1] AND SLOPEVALUE[20]
        'called from tpkg@WshedExt_CreateTempGageStds                       
        Dim pZonalDataset As IGeoDataset
        ' Stays Nothing unless the zone raster is built below, and in that case every Evaluate
        ' call receives Nothing as its raster.
        Dim pGeoDataset As IGeoDataset
        Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim pcursor As ICursor
        Dim pMouse As MouseCursor
        Dim pField As ApField
        Dim pConditionalOp As IConditionalOp
        Dim pLogicalOp As ILogicalOp
        Dim pRasterMakerOp As IRasterMakerOp
        Try
            Dim extentEnv As IEnvelope2

            Dim bWithStandardParams As Boolean = False
            Dim pLayerPoly As WshParam

            Dim cApUtils As ApUtilsGen = New ApUtilsGen
            Dim strWshTempWorkSpace As String
            Dim pGeoProc As IGeoProcessor
            'http://resources.arcgis.com/en/help/main/10.1/index.html#//00150000007w000000
            Dim pVArray As IVariantArray
            Dim pGPUtils As IGPUtilities2
            pGPUtils = New GPUtilities
            pGeoProc = New GeoProcessor

            If dSupportingData IsNot Nothing Then
                ' Standard parameters are turned on only when HASSTANDARDPARAMS parses as a
                ' Boolean "True". A missing key, an unparsable value or a Nothing dSupportingData
                ' all leave bWithStandardParams False, which skips the clip and zone-raster steps.
                If Not Boolean.TryParse(CStr(dSupportingData.GetValueString("HASSTANDARDPARAMS", "")), bWithStandardParams) Then
                    bWithStandardParams = False
                End If
            End If

            ' Bit 2 of ProgDebugLevel switches on the cursor change for desktop runs. The Finally
            ' block sets the cursor back whenever pMouse was created.
            If isArcGISServer = False AndAlso (ProgDebugLevel And 2) = 2 Then
                pMouse = New MouseCursor
                pMouse.SetCursor(2)
            End If

            ' A missing polygon leaves the output fields untouched. Because Exit Try jumps past
            ' the Return statements, the function falls through and returns the default False
            ' after Finally runs.
            If pPoly Is Nothing Then Exit Try

            ' Every output field is blanked before any evaluation, so a parameter that is not
            ' evaluated on this call never keeps a value from an earlier polygon.
            For Each pField In cApFields.Values
                pField.Value = ""
            Next

            If pZonalRaster IsNot Nothing Then
                'DEM Layer 

                '' If optional layers required 
                If bWithStandardParams Then
                    ' A caller-supplied workspace is used as is. Otherwise TempLocation from
                    ' dSupportingData is tried first, then the configured temporary raster
                    ' workspace. dSupportingData cannot be Nothing here because
                    ' bWithStandardParams is only True when it was read.
                    If pTmpWks Is Nothing Then
                        strWshTempWorkSpace = dSupportingData.GetValueString("TempLocation", "")
                        If strWshTempWorkSpace <> "" Then
                            ' The directory is normalised to end in a backslash, for example "tmp"
                            ' becomes "tmp\" and "tmp\" stays as it is.
                            strWshTempWorkSpace = IIf(Right(strWshTempWorkSpace, 1) = "\", strWshTempWorkSpace, strWshTempWorkSpace & "\")
                            pTmpWks = apProgMgr.pUtils.OpenRasterWorkspace(strWshTempWorkSpace)
                        End If

                        ' Also covers the case where TempLocation was given but
                        ' OpenRasterWorkspace returned Nothing for it.
                        If pTmpWks Is Nothing Then
                            strWshTempWorkSpace = ApConfigWSHP.GetTempRasterWorkspace("")
                            pTmpWks = apProgMgr.pUtils.OpenRasterWorkspace(strWshTempWorkSpace)
                        End If
                    End If
                    ' The analysis environment takes the zone raster's settings, and its extent is
                    ' limited to the polygon envelope snapped to that raster. It is then made the
                    ' default for the raster operators created next.
                    pRasterAnalysisEnv = ApConfigWSHP.SetNewDefaultEnvironment(pZonalRaster, "", pTmpWks)
                    pRasterAnalysisEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pPoly.Envelope, pZonalRaster)

                    pRasterAnalysisEnv.SetAsNewDefaultEnvironment()

                    pRasterAnalysisEnv.GetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, extentEnv)

                    pRasterMakerOp = New RasterMakerOpClass
                    pConditionalOp = New RasterConditionalOpClass
                    Dim pConversionOp As IConversionOp = New RasterConversionOpClass
                    pLogicalOp = New RasterMathOpsClass

                    'Extract by Polygon
                    Try
                        ' If the clip throws, the error is logged and pZonalDataset stays Nothing,
                        ' which lets the fallback below try the dataset at tempwshgeofullpath.
                        pZonalDataset = ApConfigWSHP.extractByPolygon(pZonalRaster, pPoly, 6, 0.1, pTmpWks)
                    Catch ex As Exception
                        write2Log("ExtParametersByPolyG,-285 " & ex.Message, False)
                    End Try

                    Try
                        If pZonalDataset Is Nothing Then
                            ' The full path is split into a file name and a folder for
                            ' OpenRasterDataset. A failure is only reported as a warning when
                            ' messages is supplied, and pZonalDataset then stays Nothing.
                            pZonalDataset = cApUtils.OpenRasterDataset(IO.Path.GetFileName(tempwshgeofullpath), IO.Path.GetDirectoryName(tempwshgeofullpath), Nothing)
                        End If
                    Catch ex As Exception
                        If Not (messages Is Nothing) Then messages.AddWarning("pZonalDataset is nothing, tempwshgeofullpath: " & tempwshgeofullpath)
                    End Try

                    ' With no zone dataset, zoneds is not built and pGeoDataset stays Nothing for
                    ' the evaluations below.
                    If pZonalDataset IsNot Nothing Then
                        If pTmpWks IsNot Nothing Then
                            ' The same variable is cast to each operator's environment interface
                            ' in turn, so that the temporary results of all three operators are
                            ' written to pTmpWks.
                            pRasterAnalysisEnv = pConditionalOp
                            pRasterAnalysisEnv.OutWorkspace = pTmpWks
                            pRasterAnalysisEnv = pLogicalOp
                            pRasterAnalysisEnv.OutWorkspace = pTmpWks
                            pRasterAnalysisEnv = pRasterMakerOp
                            pRasterAnalysisEnv.OutWorkspace = pTmpWks
                        End If

                        ' SetNull arguments in order are the condition raster, the false value and
                        ' the output path. IsNull gives 1 on NoData cells and 0 elsewhere, so
                        ' NoData cells stay NoData and every cell with data becomes 1. For
                        ' example, a clip cell holding 1520 becomes 1, while a cell outside the
                        ' polygon stays NoData.
                        pVArray = New VarArray
                        pVArray.Add(pLogicalOp.IsNull(pZonalDataset))
                        pVArray.Add(pRasterMakerOp.MakeConstant(1, True))
                        ' The result "zoneds" in the workspace folder is reopened below.
                        pVArray.Add(System.IO.Path.Combine(pRasterAnalysisEnv.OutWorkspace.PathName, "zoneds"))

                        ' Runs synchronously with no cancel tracker. An error thrown here is
                        ' handled by the outer Catch and makes the function return False.
                        pGeoProc.Execute("SetNull_sa", pVArray, Nothing)

                        '' set each layer    esriDataSourcesGDB.RasterWorkspaceFactoryClass.OpenFromFile
                        pGeoDataset = pGPUtils.OpenRasterDatasetFromString(System.IO.Path.Combine(pRasterAnalysisEnv.OutWorkspace.PathName, "zoneds")).CreateDefaultRaster
                    End If
                End If


            End If

            ' Only required fields that bIsDefaultField does not claim are evaluated, and a field
            ' whose Name has no WshParam entry in dWshParams is skipped. Without dWshParams, the
            ' fields simply stay blank.
            If Not dWshParams Is Nothing Then
                For Each pField In cApFields.Values
                    If pField.Required Then
                        Dim sTagName As String = pField.TagName
                        Dim pLst As List(Of String) = Nothing
                        If Not bIsDefaultField(sTagName, pLst) Then
                            pLayerPoly = dWshParams.GetValue(pField.Name)
                            If Not pLayerPoly Is Nothing Then
                                'Zonal statistics dbf field values 
                                If pZonalRaster IsNot Nothing Then
                                    ' The polygon-extent environment is applied again before each
                                    ' Evaluate. The earlier setup only happens when standard
                                    ' parameters are on, so this step is what gives every
                                    ' evaluation that environment whenever a zone raster is
                                    ' supplied.
                                    pRasterAnalysisEnv = ApConfigWSHP.SetNewDefaultEnvironment(pZonalRaster, "", pTmpWks)
                                    pRasterAnalysisEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pPoly.Envelope, pZonalRaster)
                                    pRasterAnalysisEnv.SetAsNewDefaultEnvironment()
                                End If
                                ' The returned string goes only into the field s, which each later
                                ' parameter overwrites, and the function's result does not depend
                                ' on it.
                                s = pLayerPoly.Evaluate(pGeoDataset, cApFields, bIgnoreNoData, , dSupportingData, pPoly, messages)
                            End If
                        End If
                    End If
                Next
            End If

            ' True only means nothing threw. It is returned even when the zone raster could not be
            ' built or no parameter was evaluated.
            Return True

        Catch ex As Exception
            ' A failure is reported in three places: as a full warning in messages when it is
            ' given, appended to strMsg with a hint about read-only zone rasters, and in the log.
            If messages IsNot Nothing Then
                messages.AddWarning("extparameterbypolyg " & ex.ToString)
            End If
            strMsg = strMsg & vbNewLine & ex.Message & vbNewLine & _
                "Please make sure the zone raster is not read only."
            write2Log("ExtParametersByPolyG,-317 " & ex.Message, False)
            Return False
        Finally
            ' Reset is called on whichever environment object the variable last referred to, which
            ' can be the shared default environment or one of the operators.
            If Not (pRasterAnalysisEnv Is Nothing) Then pRasterAnalysisEnv.Reset()
            pRasterAnalysisEnv = Nothing
            pConditionalOp = Nothing
            pLogicalOp = Nothing
            pRasterMakerOp = Nothing
            pGeoDataset = Nothing
            pZonalDataset = Nothing

            If pcursor IsNot Nothing Then
                ReleaseComObject(pcursor)
                pcursor = Nothing
            End If

            pField = Nothing

            ' Sets the cursor back on every exit path, including the early exit for a missing
            ' polygon.
            If pMouse IsNot Nothing Then
                pMouse.SetCursor(1)
            End If
        End Try

    End Function
End Class
