' Delineates a watershed from a single input point and records the result as a pour point feature,
' a delineated watershed polygon and, when upstream watersheds are related through a geometric
' network, a merged global watershed polygon. The point is first projected into the watershed
' class's spatial reference if needed. Per-HUC raster and vector workspaces are then opened under
' DataPath, the point is snapped to the stream grid, and exclusion polygons and a linear reference
' layer are checked before WshDelineateFromPointAndAggWsh produces the shapes. Inputs and outputs
' travel through the htParams hashtable: layer configurations, tolerances and debug flags come in,
' and keys such as PNTOID, LOID, ROIDS, MOID, RETURNMSG and the created features go out. Errors
' become RETURNMSG text rather than propagating, and the Finally block releases the COM objects
' and resets the raster analysis environment.
Option Strict Off
Option Explicit On
Imports System
Imports System.IO
Imports System.Math
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.CATALOGUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.esriSystem.esriArcGISVersion
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.ADF.CATIDs
Imports System.Runtime.InteropServices
Partial Public Class ApConfigImpact
    Inherits ESRI.PRIREFEN.ApHydro.ApConfig


    ''' -----------------------------------------------------------------------------
    ''' <summary>
    '''     doDelineationWork ds_doDelineationWork
    ''' </summary>
    ''' <param name="ipPoint"></param>
    ''' <param name="pMap"></param>
    ''' <param name="cApLayersLocal"></param>
    ''' <param name="DataPath"></param>
    ''' <param name="HucIndex"></param>
    ''' <param name="fcWatershed"></param>
    ''' <param name="fcWaterPoint"></param>
    ''' <param name="ipGlobalWorkspace"></param>
    ''' <param name="htParams">
    ''' input htParams ("ApDebug", ApDebug) for debug mode</param>
    ''' <param name="bNeedProjection">
    ''' output htParams ("LOID", value) Edge Feature OID
    ''' output htParams ("ROIDS", value) Related WSHD OIDS
    ''' output htParams ("PNTOID", value)PourPoint OID
    ''' output htParams ("MOID", value)merged WaterShed polygon OID
    ''' input bNeedProjection needs to project to the extent of current map
    ''' </param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 3/28/2012 added the query of Linear reference codes
    ''' 10/5/2011 modifed the output folder for SnapToGrid method for parallel execution.
    '''              It also calculates the correct searchtolerance
    ''' </history>
    ''' 
    Public Shared Function doDelineationWork(ByVal ipPoint As IPoint, ByVal pMap As IMap, ByVal cApLayersLocal As ApFramework.ApLayers, ByVal DataPath As String, ByVal HucIndex As String, ByVal fcWatershed As IFeatureClass, _
                                           ByVal fcWaterPoint As IFeatureClass, ByVal ipGlobalWorkspace As IFeatureWorkspace, ByVal bNeedProjection As Boolean, ByVal htParams As Hashtable) As Hashtable

        ' Start time in ticks; timing log entries pass it to Write2Log with the elapsed-time flag,
        ' including the final entry in Finally.
        Dim t0 As Long = Now.Ticks
        Dim xNode As System.Xml.XmlNode
        Dim ap_progMgr As ApFramework.ApProgworkMgr
        Dim pRelFeature As IFeature
        Dim sRasterPath As String
        Dim sVectorPath As String
        Dim pWorkspace As IWorkspace
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pRasterWorkspace As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace2
        Dim pCatchmentFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pAdjointCatchmentFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pGeoDataset As IGeoDataset
        Dim pFdrDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pStrDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pSnapStrDataset As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pDataset As IDataset
        Dim pGeoPolyHu As IGeometry
        Dim pGeoRasterLayer As IRasterLayer
        Dim pGeoRasterLayerSnap As IRasterLayer
        Dim pAplayerCur As ApFramework.ApLayer
        Dim pIDEMLayer As IIdentify
        Dim pArray As ESRI.ArcGIS.esriSystem.IArray
        Dim pRasterProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
        Dim pTopoOp As ITopologicalOperator
        ' Snap tolerance in cells; it defaults to 6 and can be overridden through htParams. It
        ' only becomes a distance when the input point is off the snap stream grid.
        Dim iSearchToleranceCellNum As Double = 6
        Dim iDebugLevel As Integer
        Dim longSearchToleranceDistance As Double
        ' Network edge search tolerance in cells. It is overwritten from SearchToleranceNumCells,
        ' which yields 0 when the key is missing and falls back to 0.5 only if reading the key
        ' throws, and is then multiplied by the cell size.
        Dim dSearchToleranceDistance As Double = 0.5
        Dim iInStream As Integer
        Dim iInExclude As Integer
        Dim iCounts As Integer
        Dim dCellSize As Double
        Dim isearchtoleranceDistance As Double
        Dim pTempWorkSpace As IWorkspace
        Dim pNewPoint As IPoint
        Dim sAPRasterName As String
        Dim pUIDGen As ApUniqueIDMgr.ApUIDGen
        Dim iCHydroID As Long
        Dim sTempString1 As String

        Dim sMessage As String
        Dim WSMsg As String = ""

        Dim pPolyFeature As IFeature
        Dim pPWaterfeature As IFeature
        Dim pNewPWFeature As IFeature
        Dim hydroID As Object
        Dim geomDelineatedWsh As ESRI.ArcGIS.Geometry.IGeometry
        Dim geomPourPoint As ESRI.ArcGIS.Geometry.IGeometry
        Dim pNewPWaterShedA As ESRI.ArcGIS.Geometry.IGeometry
        Dim lOIDofFeature As Integer
        Dim lWBOid As Integer
        Dim hucEdgeFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim hucJunctionFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pNetworkClass As IGeometricNetwork
        Dim sNetworLayer As String
        Dim sNetworkName As String
        Dim sRelationshipName As String
        Dim sReturnMsg As String
        Dim listRelFeature As String
        Dim pClosestEdge As IFeature
        Dim dDistanceFromCurve As Double
        Dim dDistanceAlongCurve As Double
        Dim pEnumNetEID As IEnumNetEID
        Dim pEnumNetEIDEdges As IEnumNetEID
        Dim pWSFeaturesSet As ApFramework.dCollection
        Dim lAddTo As Long

        Dim sDateTimeAsString As String
        Dim pPointSRef2 As ESRI.ArcGIS.Geometry.ISpatialReference2
        Dim pSWSRef2 As ESRI.ArcGIS.Geometry.ISpatialReference2
        Dim pSpatialReference As ISpatialReference2
        Dim pSpatialReference0 As ISpatialReference2 = Nothing

        Dim pWshdFClass As IFeatureClass
        Dim iFN_ExcludeReason As Integer
        Dim iex_ExcludeCode As Integer
        Dim pFldExcludeCode As ApFramework.ApField
        Dim pFldExcludeReason As ApFramework.ApField
        ' Starts True; only the exclusion-zone check can clear it, and only the exclusion check
        ' fills sIndex_Exclude with warning text.
        Dim bdelineate As Boolean = True
        Dim bNeedCheckExcludeDir As Boolean
        Dim pExcFLayer As ESRI.ArcGIS.Carto.ILayer
        Dim pApExcludeLayer As ApFramework.ApLayer
        Dim sWarningMessage As String
        Dim sIndex_Exclude As String = ""
        Dim excludeDirCode As Integer

        Dim pNearestFeature As IFeature = Nothing
        Dim pNewPoint1 As IPoint
        Dim sPoinStr As String
        Dim pCleanupThreshold As Double
        Dim pFClassLinearRef1 As ESRI.ArcGIS.Geodatabase.FeatureClass = Nothing
        Dim pApFld As ApFramework.ApField
        Dim checkLinearRef As Boolean
        Dim LinearRefMeasureIndex As Long

        Dim pTCollection As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pAnalysisEnvironment As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim pIFeatureSRF As IFeature
        Dim pHUC12Polygon As IPolygon
        Dim CleanupArea As Double
        ' Cleanup threshold in cells; it is converted to an area by multiplying by the squared
        ' cell size before it is passed to the delineation and polygon cleanup.
        Dim CleanupThresholdCell As Long = 0
        Dim pPointCol As ESRI.ArcGIS.Geometry.Point
        Dim pToPointCol As ESRI.ArcGIS.Geometry.Point
        Dim bFlexibleCheck As Boolean = False
        Dim distanceDeviation As Double

        Dim sRefNetLayerName As String
        Dim LinearRefLayer As ApFramework.ApLayer
        Dim pLinearRefLayerName As String = ""
        Dim pApLayerNetworkPoly As ApFramework.ApLayer
        Dim pNetworkPolyLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim igclass As IFeatureClass
        Dim pNameField As ApFramework.ApField
        Dim pNewGeoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim pSReferenceP As ESRI.ArcGIS.Geometry.ISpatialReference2
        Dim pSReferenceG As ESRI.ArcGIS.Geometry.ISpatialReference2
        Dim pProjectedGeo As ESRI.ArcGIS.Geometry.IPoint = Nothing
        Dim sHucIndexLinearRef As String
        Dim iFeatureWorkspace As IFeatureWorkspace
        Dim sdesPath As String
        Dim sNetworkPath As String
        Dim pNetworkWorkSpace As IWorkspace2

        Dim cApLayer As ApFramework.ApLayer
        Dim cWshdAplayer As ApFramework.ApLayer
        Dim pPntFieldDRAINID As ApFramework.ApField
        Dim pPntFieldCUNAME As ApFramework.ApField
        Dim pPntFieldDESC As ApFramework.ApField
        Dim pPntFieldHYDROID As ApFramework.ApField
        Dim pPntFieldREACHCODE As ApFramework.ApField
        Dim pPntFieldMEASURE As ApFramework.ApField
        Dim pPntFieldLAT As ApFramework.ApField
        Dim pPntFieldLON As ApFramework.ApField
        Dim pFieldHYDROID As ApFramework.ApField
        Dim pFieldDRAINID As ApFramework.ApField
        Dim pFieldCUNAME As ApFramework.ApField
        Dim pFieldDESC As ApFramework.ApField
        Dim pFieldRELATEDOIDS As ApFramework.ApField
        Dim pFieldGLOBALWSHD As ApFramework.ApField
        Dim pFieldWARNINGMSG As ApFramework.ApField
        Dim pFieldEDITED As ApFramework.ApField
        Dim pFieldExcludeCode As ApFramework.ApField

        ' add attribute to store longitude and latitude
        Dim llat As String
        Dim llog As String

        ' format Cname
        Dim sTransIDType As String = "T"
        Dim bSecondNeeded As Boolean = False
        Dim HourInt As Int32 = 0
        Dim MinInt As Int32 = 0
        Dim SecInt As Int32 = 0
        Dim MonthInt As Int32 = 0
        Dim DayInt As Int32 = 0
        Dim YearInt As Int32 = 0
        Dim Quarter As Int32 = 0

        Dim DelineateFromPointResult As ESRI.PRIREFEN.ApFramework.dCollection
        Dim projectText As String

        Try
            ' The exclusion code stays 0 unless the exclusion check changes it, and it is written
            ' into the ExcludeCode field of each watershed polygon created.
            excludeDirCode = 0

            ' debug level
            iDebugLevel = 0
            Try
                ' The debug level is a set of bit flags: value 2 enables step-by-step tracing
                ' messages and value 1 enables elapsed-time messages. A lookup that throws leaves
                ' the level at 0, so no optional logging happens.
                iDebugLevel = ApFramework.ApConfigBasic.HashtableGetInteger(htParams, "ApDebug", 0)
            Catch ex As Exception
                iDebugLevel = 0
            End Try

            sWarningMessage = ""

            ' The shared progress manager supplies pUtils, which every workspace, dataset, feature
            ' class and layer lookup below goes through.
            ap_progMgr = ApFramework.ApConfigWork.apProgMgr

            ' field name support
            cApLayer = ApFramework.ApConfigBasic.HashtableGetValue(htParams, "GlobalWatershedPoint", Nothing, True)
            cWshdAplayer = ApFramework.ApConfigBasic.HashtableGetValue(htParams, "GlobalWatershed", Nothing, True)

            pPntFieldDRAINID = cApLayer.Fields.GetApFieldByTagName("DRAINID")
            pPntFieldCUNAME = cApLayer.Fields.GetApFieldByTagName(FN_CUNAME)
            pPntFieldDESC = cApLayer.Fields.GetApFieldByTagName(FN_DESCRIPTION)

            pFieldHYDROID = cWshdAplayer.Fields.GetApFieldByTagName("HYDROID")
            pFieldDRAINID = cWshdAplayer.Fields.GetApFieldByTagName("DRAINID")
            pFieldCUNAME = cWshdAplayer.Fields.GetApFieldByTagName(FN_CUNAME)
            pFieldDESC = cWshdAplayer.Fields.GetApFieldByTagName(FN_DESCRIPTION)
            pFieldRELATEDOIDS = cWshdAplayer.Fields.GetApFieldByTagName("RELATEDOIDS")
            pFieldGLOBALWSHD = cWshdAplayer.Fields.GetApFieldByTagName("GLOBALWSHD")
            pFieldWARNINGMSG = cWshdAplayer.Fields.GetApFieldByTagName("WARNINGMSG")
            pFieldEDITED = cWshdAplayer.Fields.GetApFieldByTagName("Edited")
            pFieldExcludeCode = cWshdAplayer.Fields.GetApFieldByTagName("ExcludeCode")


            ' Project might not be the same as the project of this computer
            projectText = ApFramework.ApConfigBasic.HashtableGetString(htParams, "FromProjectionText", "")

            If Not projectText = "" Then
                bNeedProjection = True
            End If

            If (iDebugLevel And 2) = 2 Then
                Write2Log("in dodelineationwork: before projection, Need Projection= " & bNeedProjection, False, -1, True, "", Nothing)
            End If
            ' compare the point projection with DEM layer projection
            Dim pSW_PolyfeatureClass As IFeatureClass
            Dim pSW_Geodataset As IGeoDataset
            ' The watershed feature class's spatial reference is the target reference for the
            ' input point.
            pSW_PolyfeatureClass = fcWatershed
            pSW_Geodataset = pSW_PolyfeatureClass
            pSWSRef2 = pSW_Geodataset.SpatialReference

            If projectText <> "" Then
                ' The point's source reference is built from the PRJ text; if the text cannot be
                ' parsed, the reference is left Nothing so the map's reference is tried next.
                Try
                    Dim pSpatialReferenceFact As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory
                    pSpatialReferenceFact = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironment
                    pPointSRef2 = pSpatialReferenceFact.CreateESRISpatialReferenceFromPRJ(projectText)
                Catch ex As Exception
                    pPointSRef2 = Nothing
                End Try
            End If

            ' If still nothing use pMap.SpatialReference
            If pPointSRef2 Is Nothing And Not pMap Is Nothing Then
                ' Without a map and without usable PRJ text the point has no known source
                ' reference, and the projection step below is skipped.
                pPointSRef2 = pMap.SpatialReference
            End If

            ' conditionally project the point
            If bNeedProjection = True And pPointSRef2 Is Nothing = False _
                And pSWSRef2 Is Nothing = False Then
                ' References are compared by name only, so a point whose reference name matches
                ' the watershed class's is used with its coordinates unchanged.
                If pPointSRef2.Name <> pSWSRef2.Name Then
                    ipPoint = doProjection(ipPoint, pSWSRef2, pPointSRef2, ApFramework.ApConfigBasic.HashtableGetString(htParams, "FromProjectionText", ""), ApFramework.ApConfigBasic.HashtableGetString(htParams, "FromProjectionFileName", ""))
                End If
            End If
            If (iDebugLevel And 2) = 2 Then
                Write2Log("in dodelineationwork: after doprojection", False, -1, True, "", Nothing)
            End If

            ' A trailing backslash is ensured so paths can be appended. For example, DataPath
            ' "C:\data" with HucIndex "H1" gives the raster path "C:\data\H1\" and the vector path
            ' "C:\data\H1\H1.gdb".
            DataPath = IIf(Right(DataPath, 1) = "\", DataPath, DataPath & "\")

            sRasterPath = DataPath & HucIndex
            sVectorPath = DataPath & HucIndex & "\" & HucIndex & ".gdb"


            If (iDebugLevel And 2) = 2 Then
                Write2Log("sRasterPath " & sRasterPath, False, -1, True, "", Nothing)
                Write2Log("sVectorPath  " & sVectorPath, False, -1, True, "", Nothing)
            End If
            ' try to open FileGDB before trying to open MDB
            Dim fwTemp As IWorkspace2
            ' A file geodatabase is tried first; if it does not open, the personal geodatabase
            ' with the same base name and an .mdb extension is used, and sVectorPath is updated so
            ' the messages below report the path actually tried.
            fwTemp = ap_progMgr.pUtils.Try2OpenFileGDB(sVectorPath, 0)
            If fwTemp Is Nothing Then

                sVectorPath = DataPath & HucIndex & "\" & HucIndex & ".mdb"

                ' open the vector workspace.
                pFeatureWorkspace = ap_progMgr.pUtils.OpenAccessWorkSpace(sVectorPath, 0)
            Else
                pFeatureWorkspace = fwTemp
            End If

            ' This entry is written whatever the debug level and records whether the vector
            ' workspace opened.
            Write2Log("sVectorPath  " & sVectorPath & (pFeatureWorkspace Is Nothing), False, -1, True, "", Nothing)

            ' open the raster workspace that contains the necessary data.
            pRasterWorkspace = ap_progMgr.pUtils.OpenRasterWorkspace(sRasterPath)

            ' get a pointer to the workspace interface.
            pWorkspace = pRasterWorkspace

            ' Both workspaces are tested before the message is built. sMessage starts as a single
            ' space, which marks that no text has been added yet, so when both are missing the two
            ' sentences are joined by a line break. The jump to ExitSub still runs Finally and
            ' returns htParams with RETURNMSG set, without raising an exception.
            If pFeatureWorkspace Is Nothing Or pRasterWorkspace Is Nothing Then
                If (iDebugLevel And 2) = 2 Then
                    Write2Log("pFeatureWorkspace Is Nothing " & (pFeatureWorkspace Is Nothing) & " or pRasterWorkspace Is Nothing " & (pRasterWorkspace Is Nothing), False, -1, True, "", Nothing)
                End If
                sMessage = " "
                If pRasterWorkspace Is Nothing Then
                    sMessage = "Raster workspace " & sRasterPath & " does not exist."
                End If
                If pFeatureWorkspace Is Nothing Then
                    If sMessage = " " Then
                        sMessage = "Feature workspace " & sVectorPath & " does not exist."
                    Else
                        sMessage = sMessage & vbNewLine & "Feature workspace " & sVectorPath & " does not exist."
                    End If
                End If
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sMessage, True)
                GoTo ExitSub
            End If

            '  open flowdirection raster dataset.
            Try
                ' Each required raster is found by its tag in cApLayersLocal and opened from the
                ' raster workspace. Any failure, including a missing tag (which makes pAplayerCur
                ' Nothing), surfaces as the same "Problem with:" message, because the inner Throw
                ' is caught and rethrown with identical text.
                pAplayerCur = cApLayersLocal.GetApLayerByTagName("FlowDirGrid")
                pFdrDataset = ap_progMgr.pUtils.OpenRasterDataset(Trim(pAplayerCur.Name), pWorkspace.PathName, pRasterWorkspace)
                If (iDebugLevel And 2) = 2 Then
                    If Not pAplayerCur Is Nothing Then
                        Write2Log(pAplayerCur.Name & " " & pWorkspace.PathName, False, -1, True, "", Nothing)
                        Write2Log("pFdrDataset Is Nothing " & (pFdrDataset Is Nothing), False, -1, True, "", Nothing)
                    End If
                End If
                If pFdrDataset Is Nothing Then
                    Throw New ApplicationException("Problem with:FlowDirGrid")
                End If
            Catch ex As Exception
                Throw New ApplicationException("Problem with:FlowDirGrid")
            End Try

            '  open stream grid raster dataset.
            Try
                pAplayerCur = cApLayersLocal.GetApLayerByTagName("StreamGrid")
                pStrDataset = ap_progMgr.pUtils.OpenRasterDataset(Trim(pAplayerCur.Name), pWorkspace.PathName, pRasterWorkspace)
                If pStrDataset Is Nothing Then
                    Throw New ApplicationException("Problem with:StreamGrid")
                End If
            Catch ex As Exception
                Throw New ApplicationException("Problem with:StreamGrid")
            End Try


            ' special layer that has true snap
            Try
                ' The snap stream grid is optional: if its tag or dataset is missing, the ordinary
                ' stream grid is used for both the on-stream test and the snapping.
                pAplayerCur = cApLayersLocal.GetApLayerByTagName("SnapStreamGrid")
                pSnapStrDataset = ap_progMgr.pUtils.OpenRasterDataset(Trim(pAplayerCur.Name), pWorkspace.PathName, pRasterWorkspace)
                If pSnapStrDataset Is Nothing Then
                    pSnapStrDataset = pStrDataset
                End If
            Catch ex As Exception
                pSnapStrDataset = pStrDataset
            End Try

            '  open rawDEM raster dataset.
            Try
                pAplayerCur = cApLayersLocal.GetApLayerByTagName("RawDEM")
                ' The raw DEM is opened only to confirm that it exists in the workspace; the
                ' dataset itself is not kept.
                If ap_progMgr.pUtils.OpenRasterDataset(Trim(pAplayerCur.Name), pWorkspace.PathName, pRasterWorkspace) Is Nothing Then Throw New ApplicationException("Problem with:RawDEM")
            Catch ex As Exception
                Throw New ApplicationException("Problem with:RawDEM")
            End Try


            ' From here pWorkspace refers to the vector workspace; it is reassigned to the
            ' watershed class's workspace after snapping.
            pWorkspace = pFeatureWorkspace

            Try
                ' Catchment and AdjointCatchment are both required and come from the per-HUC
                ' vector workspace; both are passed to the delineation.
                pAplayerCur = cApLayersLocal.GetApLayerByTagName("Catchment")
                pCatchmentFeatureClass = ap_progMgr.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(pAplayerCur.Name))
            Catch ex As Exception
                Throw New ApplicationException("Problem with:Catchment")
            End Try

            Try
                pAplayerCur = cApLayersLocal.GetApLayerByTagName("AdjointCatchment")
                pAdjointCatchmentFeatureClass = ap_progMgr.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(pAplayerCur.Name))
            Catch ex As Exception
                Throw New ApplicationException("Problem with:AdjointCatchment")
            End Try

            ' Raster layers are built around the stream and snap stream datasets so that their
            ' IIdentify interface can report the cell value under a point.
            pGeoRasterLayer = New RasterLayer
            pGeoRasterLayer.CreateFromDataset(pStrDataset)
            pGeoRasterLayerSnap = New RasterLayer
            pGeoRasterLayerSnap.CreateFromDataset(pSnapStrDataset)


            If pFdrDataset IsNot Nothing Then
                ' The flow-direction default raster supplies the cell size, the raster analysis
                ' extent and the raster passed to the delineation.
                pGeoDataset = pFdrDataset.CreateDefaultRaster
                Dim pFdrLayer As IRasterLayer = New RasterLayer
                pFdrLayer.CreateFromDataset(pFdrDataset)

                pIDEMLayer = CType(pFdrLayer, IIdentify)
            Else
                Throw New ApplicationException("Problem with flowdirection layer.")
            End If

            '  Identify the Point on the FDR raster dataset

            pArray = pIDEMLayer.Identify(ipPoint)

            ' Identify on the flow-direction layer returns Nothing when the point falls outside
            ' the raster, which stops the delineation with the point's coordinates in the message.
            If pArray Is Nothing Then
                Throw New ApplicationException("Point: x = " & ipPoint.X & ", y = " & ipPoint.Y & " is outside of available data!")
            End If

            If (iDebugLevel And 2) = 2 Then
                Write2Log("Check whether point is on river", False, -1, True, "", Nothing)
            End If

            ' snap tolerance in terms of number of cells
            Try
                ' If reading the setting throws, the tolerance reverts to 6 cells.
                iSearchToleranceCellNum = ApFramework.ApConfigBasic.HashtableGetInteger(htParams, K_SNAPTOLERANCENUMCELLS, iSearchToleranceCellNum)
            Catch ex As Exception
                iSearchToleranceCellNum = 6 ' 6 cells
            End Try

            pIDEMLayer = CType(pGeoRasterLayerSnap, IIdentify)

            ' A "NoData" map tip on the snap grid means the point is off the stream, so the full
            ' cell tolerance is used; on a stream cell the tolerance becomes 0, which makes the
            ' search distance 0 and skips snapping. A Nothing result is treated the same as
            ' off-stream.
            pArray = pIDEMLayer.Identify(ipPoint)
            If Not pArray Is Nothing Then
                If CType(pArray.Element(0), IRasterIdentifyObj).MapTip = "NoData" Then
                    ' if cell value ="nodata" the point is not on the streamgrid, so snap the point.
                    iInStream = CInt(iSearchToleranceCellNum)
                Else ' the point is on the streamgrid.
                    iInStream = 0
                End If
            Else
                iInStream = CInt(iSearchToleranceCellNum)
            End If


            pRasterProps = pGeoDataset
            ' The cell size comes from the flow-direction raster, unrounded. For
            ' example, 30-unit cells with the default 6-cell tolerance give a 180-unit snap search
            ' distance.
            dCellSize = pRasterProps.MeanCellSize.X
            isearchtoleranceDistance = dCellSize * iInStream


            ' if the point is not on the stream, then reset the point
            ' the snap uses a temp folder with Shapefile, use MDB will throw an exception.
            sTempString1 = ap_progMgr.pUtils.pUtilsSup.ReturnTempPath
            ' The temp folder gets a trailing backslash and is opened as a vector workspace for
            ' SnapToGrid; this workspace is released in Finally.
            sTempString1 = IIf(Microsoft.VisualBasic.Right(sTempString1, 1) = "\", sTempString1, sTempString1 & "\")
            pTempWorkSpace = ap_progMgr.pUtils.OpenVectorWorkSpace(sTempString1, 0)

            ' A zero distance occurs only when the point already sits on a snap-grid cell (or the
            ' configured tolerance is 0), so the point is used unchanged.
            If isearchtoleranceDistance = 0 Then
                pNewPoint = ipPoint
            Else
                pNewPoint = SnapToGrid(ap_progMgr, ipPoint, pSnapStrDataset, isearchtoleranceDistance, pTempWorkSpace, iCounts)
            End If

            ' From here on both ipPoint and pNewPoint refer to the snapped point.
            ipPoint = pNewPoint

            '  set the analysis environment.
            pDataset = fcWatershed
            ' The watershed class's workspace is passed to the delineation and is also the
            ' workspace in which HYDROID values are generated.
            pWorkspace = pDataset.Workspace
            ' use the feature dataset name if the catchment is from a feature database.
            Try
                ' A standalone watershed class has no feature dataset, so reading its Name throws
                ' and the catch leaves the name empty.
                sAPRasterName = fcWatershed.FeatureDataset.Name
            Catch ex As Exception
                sAPRasterName = ""
            End Try


            ' check whether the snapped point is on the stream grid
            pIDEMLayer = CType(pGeoRasterLayer, IIdentify)

            ' The snapped point is tested against the plain stream grid: iInExclude becomes 1 only
            ' when it lands on a stream cell, and this flag is handed to the delineation.
            pArray = pIDEMLayer.Identify(pNewPoint)

            If Not pArray Is Nothing Then
                If CType(pArray.Element(0), IRasterIdentifyObj).MapTip = "NoData" Then
                    iInExclude = 0
                Else
                    iInExclude = 1
                End If
            Else
                iInExclude = 0
            End If

            If (iDebugLevel And 2) = 2 Then
                Write2Log("in dodelineationwork: check exclude zone", False, -1, True, "", Nothing)
            End If

            '  get the ExcludePoly layer from configure file
            bNeedCheckExcludeDir = False
            ' Exclusion checking is optional. It needs the ExcludePoly configuration, a matching
            ' valid layer in the map (found by name, then by alias) and both ExcludeCode and
            ' ExcludeReason fields with non-negative indexes in that layer's class.
            pApExcludeLayer = ApFramework.ApConfigBasic.HashtableGetValue(htParams, "ExcludePoly", Nothing, True)
            If Not pApExcludeLayer Is Nothing Then
                pExcFLayer = ap_progMgr.pUtils.GetpLayerByName(pMap, pApExcludeLayer.Name, False)
                If pExcFLayer Is Nothing Then
                    pExcFLayer = ap_progMgr.pUtils.GetpLayerByName(pMap, pApExcludeLayer.AliasName, False)
                End If
                If (Not pExcFLayer Is Nothing) AndAlso (pExcFLayer.Valid) Then

                    ' get feature class
                    pWshdFClass = (CType(pExcFLayer, IFeatureLayer)).FeatureClass
                    ' update field indexes.
                    pApExcludeLayer.Fields.UpdateFieldsIndex(pWshdFClass)

                    ' Get the fields first 
                    pFldExcludeCode = pApExcludeLayer.Fields.GetApFieldByName("ExcludeCode")
                    pFldExcludeReason = pApExcludeLayer.Fields.GetApFieldByName("ExcludeReason")

                    If Not pFldExcludeCode Is Nothing And Not pFldExcludeReason Is Nothing Then
                        iex_ExcludeCode = pFldExcludeCode.index
                        iFN_ExcludeReason = pFldExcludeReason.index
                        If iex_ExcludeCode > -1 And iFN_ExcludeReason > -1 Then
                            bNeedCheckExcludeDir = True
                        End If
                    End If
                End If
                If (iDebugLevel And 2) = 2 Then
                    Write2Log("in dodelineationwork: bCheckExclude= " & bNeedCheckExcludeDir, False, -1, True, "", Nothing)
                End If
                ' if it is inside exclude zone, CheckExcludeZone returns bdelineate and the warning message

                If bNeedCheckExcludeDir Then
                    ' Without a usable exclusion layer the check is skipped, sIndex_Exclude stays
                    ' empty and bdelineate stays True.
                    sIndex_Exclude = CheckExcludeZone(pNewPoint, pWshdFClass, iFN_ExcludeReason, iex_ExcludeCode, bdelineate, excludeDirCode)
                End If
            End If

            If (iDebugLevel And 2) = 2 Then
                Write2Log("in dodelineationwork: bdelineate = " & bdelineate, False, -1, True, "", Nothing)
            End If

            'End of check exclude zone
            If bdelineate = True Then
                ' Semicolons in the warning text become the separator text. For example, "A;B"
                ' yields "The delineation was completed successfully with the following
                ' warning(s): ' + '\n    - A ' + '\n    - B". The raw text is also kept under
                ' WARNINGDEL.
                If Trim(sIndex_Exclude) <> "" Then
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "WARNINGDEL", sIndex_Exclude, False)
                    sWarningMessage = Replace(sIndex_Exclude, ";", " ' + '\n    - ")
                    sWarningMessage = "The delineation was completed successfully with the following warning(s): ' + '\n    - " & sWarningMessage
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sWarningMessage, False)
                End If
            Else
                ' The exit happens only when warning text exists; a False flag with blank text
                ' lets the delineation continue.
                If Trim(sIndex_Exclude) <> "" Then
                    sWarningMessage = Replace(sIndex_Exclude, ";", " ' + '\n    - ")
                    sWarningMessage = "The delineation was not processed with the following warning(s): ' + '\n    - " & sWarningMessage
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sWarningMessage, False)
                    GoTo ExitSub
                End If
            End If

            ' A non-blank network name switches to the reference-network path, which reads that
            ' network's layers from the NHDTrace section of ArcHydroTools.xml; a missing node ends
            ' the call with a message.
            sRefNetLayerName = ApFramework.ApConfigBasic.HashtableGetValue(htParams, "LinearRefNetworkName", sMessage, True)

            If sRefNetLayerName <> "" Then
                xNode = ap_progMgr.GetFunctionParamNode(ConfigNodeName("ArcHydroTools.xml"), _
                    "NHDTrace", _
                    ApFramework.ApConfigWork.K_LayersNode & "[@TagName='" & sRefNetLayerName & "']", "", "")
                If xNode Is Nothing Then
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "NetworkLayers node for network " & sRefNetLayerName & " not found.", False)
                    GoTo ExitSub
                End If

                Dim pApNetwork1 As ApFramework.ApLayers = ap_progMgr.GetApLayers(xNode, "TagName")
                ' The LinearRefLayer configuration is published to htParams both by name and as an
                ' object, for use by later steps.
                LinearRefLayer = pApNetwork1.GetApLayerByTagName("LinearRefLayer")

                If Not LinearRefLayer Is Nothing Then
                    pLinearRefLayerName = LinearRefLayer.Name
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayerName", LinearRefLayer.Name, False)
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayer", LinearRefLayer, False)
                End If

                pApLayerNetworkPoly = pApNetwork1.GetApLayerByTagName("NetworkPoly")
                If Not pApLayerNetworkPoly Is Nothing Then
                    sNetworLayer = pApLayerNetworkPoly.Name

                    ' The NetworkPoly layer is matched in the map by dataset name. The point is
                    ' projected into that layer's reference when the names differ, and getHucIndex
                    ' then reads the Name field of the polygon under it to get the HUC that holds
                    ' the reference network. Errors here are only logged, which leaves
                    ' sHucIndexLinearRef empty.
                    pNetworkPolyLayer = ap_progMgr.pUtils.GetpLayerByDatasetName(pMap, sNetworLayer, "")

                    If Not pNetworkPolyLayer Is Nothing AndAlso pNetworkPolyLayer.Valid Then
                        Try
                            igclass = pNetworkPolyLayer.FeatureClass
                            pApLayerNetworkPoly.Fields.UpdateFieldsIndex(igclass)
                            pNameField = pApLayerNetworkPoly.Fields.GetApFieldByTagName("Name")
                            If pNameField Is Nothing Then
                                Write2Log("Name field not found in " & igclass.AliasName & ".", False, -1, True, "", Nothing)
                            End If

                            If Not igclass Is Nothing Then
                                pNewGeoDataset = igclass
                                If Not pNewPoint.SpatialReference Is Nothing And Not pNewGeoDataset.SpatialReference Is Nothing Then
                                    pSReferenceP = pNewPoint.SpatialReference
                                    pSReferenceG = pNewGeoDataset.SpatialReference

                                    If pSReferenceP.Name <> pSReferenceG.Name Then
                                        Dim pochangePPP As ESRI.ArcGIS.Geometry.Point
                                        pochangePPP = New ESRI.ArcGIS.Geometry.Point
                                        pochangePPP.PutCoords(pNewPoint.X, pNewPoint.Y)
                                        pochangePPP.SpatialReference = pSReferenceP
                                        ApHydro.GeometryHelper.projectGeo(pochangePPP, pSReferenceG, "", "")
                                        pProjectedGeo = pochangePPP
                                    End If

                                End If

                                If pProjectedGeo Is Nothing Then
                                    pProjectedGeo = pNewPoint
                                End If

                                sHucIndexLinearRef = getHucIndex(pProjectedGeo, igclass, pNameField.index)
                            End If
                        Catch ex As Exception
                            Write2Log("doDelineationWork: " & ex.ToString, False, -1, True, "", Nothing)
                        End Try

                    End If

                End If


                ' When a HUC was found, the linear reference class is opened from that HUC's own
                ' geodatabase under the network's configured DataPath (file geodatabase first,
                ' then .mdb), and the map lookup below is skipped.
                If sHucIndexLinearRef <> "" Then
                    ' change the Data Path to this HUC to open the reference network layer for snap
                    sdesPath = ap_progMgr.GetFunctionParam(ConfigNodeName("ArcHydroTools.xml"), _
                    "NHDTrace", _
                    ApFramework.ApConfigWork.K_LayersNode & "[@TagName='" & sRefNetLayerName & "']/DataPath", "", "")
                    sdesPath = IIf(Right(sdesPath, 1) = "\", sdesPath, sdesPath & "\")

                    sNetworkPath = sdesPath & sHucIndexLinearRef & "\" & sHucIndexLinearRef & ".gdb"

                    pNetworkWorkSpace = ap_progMgr.pUtils.Try2OpenFileGDB(sNetworkPath, 0)
                    If pNetworkWorkSpace Is Nothing Then
                        'try mdb
                        sNetworkPath = sdesPath & sHucIndexLinearRef & "\" & sHucIndexLinearRef & ".mdb"
                        iFeatureWorkspace = ap_progMgr.pUtils.OpenAccessWorkSpace(sNetworkPath, 0)
                    Else
                        iFeatureWorkspace = pNetworkWorkSpace
                    End If

                    Try
                        pFClassLinearRef1 = ap_progMgr.pUtils.OpenFeatureClass(iFeatureWorkspace, Trim(pLinearRefLayerName))
                    Catch ex As Exception
                        Write2Log("GetLinearRefCodeAndMeasure: " & ex.ToString, False, -1, True, "", Nothing)
                    End Try
                    GoTo ExxitPoint
                End If

                ' Otherwise the class comes from the map. When only the alias matches, the alias
                ' replaces LinearRefLayerName in htParams.
                If Not LinearRefLayer Is Nothing Then
                    pExcFLayer = ap_progMgr.pUtils.GetpLayerByName(pMap, LinearRefLayer.Name, False)
                    If pExcFLayer Is Nothing Then
                        pExcFLayer = ap_progMgr.pUtils.GetpLayerByName(pMap, LinearRefLayer.AliasName, False)
                        ApFramework.ApConfigBasic.HashtableAddValue(htParams, "LinearRefLayerName", LinearRefLayer.AliasName, True)
                        pLinearRefLayerName = LinearRefLayer.AliasName
                    End If
                    If (Not pExcFLayer Is Nothing) AndAlso (pExcFLayer.Valid) Then
                        pFClassLinearRef1 = CType(pExcFLayer, IFeatureLayer).FeatureClass
                    End If
                End If

            Else
                ' no reference network, then just delineate the HUC12

                checkLinearRef = False
                LinearRefLayer = ApFramework.ApConfigBasic.HashtableGetValue(htParams, "LinearRefLayer", Nothing, True)
                If Not LinearRefLayer Is Nothing Then
                    pExcFLayer = ap_progMgr.pUtils.GetpLayerByName(pMap, LinearRefLayer.Name, False)
                    If pExcFLayer Is Nothing Then
                        pExcFLayer = ap_progMgr.pUtils.GetpLayerByName(pMap, LinearRefLayer.AliasName, False)
                    End If
                    ' if the layer is not found in pMap, then open the feature class
                    If pExcFLayer Is Nothing Then
                        pFClassLinearRef1 = ap_progMgr.pUtils.OpenFeatureClass(pFeatureWorkspace, Trim(LinearRefLayer.Name))
                    ElseIf (pExcFLayer.Valid) Then
                        pFClassLinearRef1 = CType(pExcFLayer, IFeatureLayer).FeatureClass
                    End If
                End If
            End If

ExxitPoint:
            ' Linear referencing is enabled only when the class was obtained and its LinearRefCode
            ' field has a non-negative index; that index is later used to read the reach code.
            If Not pFClassLinearRef1 Is Nothing Then
                LinearRefLayer.Fields.UpdateFieldsIndex(pFClassLinearRef1)
                pApFld = LinearRefLayer.Fields.GetApFieldByTagName("LinearRefCode")
                If Not pApFld Is Nothing Then

                    LinearRefMeasureIndex = pApFld.index

                    If LinearRefMeasureIndex > -1 Then
                        checkLinearRef = True
                    End If
                End If
            End If

            If (iDebugLevel And 2) = 2 Then
                Write2Log("checkLinearRef= " & checkLinearRef, False, -1, True, "", Nothing)
            End If


            ' search tolerance in number of cells for the linear reference
            Try
                ' The linear reference tolerance in cells is 0 when the key is missing, which
                ' makes the search distance 0; it falls back to 10 only if reading the key throws.
                pCleanupThreshold = ApFramework.ApConfigBasic.HashtableGetDouble(htParams, "LinearRefSearchToleranceNumCells", 0)
            Catch ex As Exception
                pCleanupThreshold = 10
            End Try

            If checkLinearRef = True Then
                Dim pGeoDataset1 As IGeoDataset
                pGeoDataset1 = pFClassLinearRef1
                pSpatialReference = pMap.SpatialReference
                ' The linear reference class's reference is compared by name with the watershed
                ' reference later to decide whether the tolerance must be measured in a different
                ' reference.
                pSpatialReference0 = pGeoDataset1.SpatialReference
            End If

            '  Get the catchment polygon under the point.
            Dim pISpatialFil As ISpatialFilter
            ' The first catchment intersecting the snapped point sets the raster analysis extent
            ' to its envelope. With no intersecting catchment the environment is left as it was
            ' and nothing is reset in Finally.
            pISpatialFil = New SpatialFilter
            pISpatialFil.Geometry = pNewPoint

            pISpatialFil.GeometryField = pCatchmentFeatureClass.ShapeFieldName
            pISpatialFil.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pTCollection = pCatchmentFeatureClass.Search(pISpatialFil, False)
            pIFeatureSRF = pTCollection.NextFeature

            ' restrict the raster analysis environment to the HUC12 in focus.
            If (Not pIFeatureSRF Is Nothing) Then

                pHUC12Polygon = pIFeatureSRF.Shape
                pAnalysisEnvironment = ap_progMgr.pUtils.SetAnalysisEnvironment(pGeoDataset, pHUC12Polygon.Envelope)

            End If

            If Not pTCollection Is Nothing Then
                ' The cursor is released immediately and set to Nothing, so the check in Finally
                ' finds nothing further to release.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTCollection)
                pTCollection = Nothing
            End If

            Try
                ' A failure to read the setting resets the threshold to 0 cells, which gives a
                ' cleanup area of 0.
                CleanupThresholdCell = ApFramework.ApConfigBasic.HashtableGetInteger(htParams, "CleanupThresholdNumCells", CleanupThresholdCell)
            Catch ex As Exception
                CleanupThresholdCell = 0
            End Try

            ' Get cleanup area in map units:
            CleanupArea = CleanupThresholdCell * dCellSize * dCellSize
            ' The delineation receives both catchment classes keyed on their GRIDID fields, the
            ' on-stream flag and the cleanup area. It returns a collection holding the watershed
            ' polygon under POURWSH and the pour point under POURPNT.
            DelineateFromPointResult = WshDelineateFromPointAndAggWsh(ap_progMgr, pWorkspace, sAPRasterName, pGeoDataset, _
                                                                      pStrDataset, pNewPoint, Nothing, pCatchmentFeatureClass, pAdjointCatchmentFeatureClass, _
                                                                      "GRIDID", "GRIDID", 0, iInExclude, WSMsg, CleanupArea)
            If DelineateFromPointResult Is Nothing Then
                Throw New ApplicationException("The delineation did not return any shape.")
            End If
            geomDelineatedWsh = DelineateFromPointResult.GetValue("POURWSH")
            geomPourPoint = DelineateFromPointResult.GetValue("POURPNT")

            ' The pour point is required; the polygon is taken as returned and assigned to the new
            ' watershed feature below.
            If geomPourPoint Is Nothing Then
                Throw New ApplicationException("The delineation did not return any point.")
            End If

            ' new format of CUNAME
            sDateTimeAsString = ApFramework.ApConfigBasic.GetDateTimeAsString(Now, bSecondNeeded, HourInt, MinInt, SecInt, MonthInt, DayInt, YearInt, Quarter)
            sDateTimeAsString = sTransIDType & sDateTimeAsString
            ' The pour point feature is created first so that its HYDROID can be generated before
            ' the watershed polygon's.
            pPWaterfeature = fcWaterPoint.CreateFeature
            ' Subtype defaults are applied before any attribute of the point is set.
            CType(pPWaterfeature, IRowSubtypes).InitDefaultValues()
            pPWaterfeature.Shape = geomPourPoint

            ' use the tagnames found in the configuration file to support real world data import

            pPntFieldDRAINID = cApLayer.Fields.GetApFieldByTagName("DRAINID")
            pPntFieldCUNAME = cApLayer.Fields.GetApFieldByTagName(FN_CUNAME)
            pPntFieldHYDROID = cApLayer.Fields.GetApFieldByTagName("HYDROID")
            pPntFieldDESC = cApLayer.Fields.GetApFieldByTagName(FN_DESCRIPTION)
            pPntFieldREACHCODE = cApLayer.Fields.GetApFieldByTagName("REACHCODE")
            pPntFieldMEASURE = cApLayer.Fields.GetApFieldByTagName("Measure")
            pPntFieldLAT = cApLayer.Fields.GetApFieldByTagName("Latitude")
            pPntFieldLON = cApLayer.Fields.GetApFieldByTagName("Longitude")

            ' add attributes to store longitude and latitude 
            If Not pPntFieldLAT Is Nothing And Not pPntFieldLON Is Nothing Then
                If pPntFieldLAT.index > -1 And pPntFieldLON.index > -1 Then
                    ' ComputeLatLonFromPoint returns the hashtable carrying LAT and LON. Prefixing
                    ' with "" turns a missing value into an empty string, which fails IsNumeric so
                    ' nothing is written. Values are rounded to four decimals; for example,
                    ' -77.03456789 is written as "-77.0346".
                    htParams = ComputeLatLonFromPoint(pMap, pPWaterfeature.ShapeCopy, fcWaterPoint, htParams)
                    llat = "" & ApFramework.ApConfigBasic.HashtableGetValue(htParams, "LAT", Nothing, True)
                    llog = "" & ApFramework.ApConfigBasic.HashtableGetValue(htParams, "LON", Nothing, True)
                    If IsNumeric(llat) And IsNumeric(llog) Then
                        ap_progMgr.pUtils.SetValue(pPWaterfeature, pPntFieldLAT.Name, FormatNumber(System.Math.Round(CDbl(llat), 4), 4))
                        ap_progMgr.pUtils.SetValue(pPWaterfeature, pPntFieldLON.Name, FormatNumber(System.Math.Round(CDbl(llog), 4), 4))
                    End If

                End If
            End If
            'end of add attributes: lat lon

            pFieldHYDROID = cWshdAplayer.Fields.GetApFieldByTagName("HYDROID")
            pFieldDRAINID = cWshdAplayer.Fields.GetApFieldByTagName("DRAINID")
            pFieldCUNAME = cWshdAplayer.Fields.GetApFieldByTagName(FN_CUNAME)
            pFieldDESC = cWshdAplayer.Fields.GetApFieldByTagName(FN_DESCRIPTION)
            pFieldRELATEDOIDS = cWshdAplayer.Fields.GetApFieldByTagName("RELATEDOIDS")
            pFieldGLOBALWSHD = cWshdAplayer.Fields.GetApFieldByTagName("GLOBALWSHD")
            pFieldWARNINGMSG = cWshdAplayer.Fields.GetApFieldByTagName("WARNINGMSG")
            pFieldEDITED = cWshdAplayer.Fields.GetApFieldByTagName("Edited")
            pFieldExcludeCode = cWshdAplayer.Fields.GetApFieldByTagName("ExcludeCode")


            ' Descriptions mark the feature kind with a prefix on the HUC: "P" for the pour point,
            ' "W" for the delineated polygon and "GW" for the merged global watershed.
            If Not pPntFieldDESC.index < 0 Then
                pPWaterfeature.Value(pPntFieldDESC.index) = "P" & HucIndex
            End If

            If pPntFieldCUNAME.index > 0 Then
                pPWaterfeature.Value(pPntFieldCUNAME.index) = sDateTimeAsString
            End If
            ap_progMgr.pUtils.SetValue(pPWaterfeature, "HUCID", HucIndex)

            ' hydroID generation for multi-tasking
            pUIDGen = New ApUniqueIDMgr.ApUIDGen
            If (ApFramework.ApConfigBasic.WebDebug And 2) = 2 Then
                Write2Log("(pWorkspace)=" & pWorkspace.PathName, False, -1, True, "", Nothing)
                Write2Log("(pUniqueIDGen is nothing)=" & (pUIDGen Is Nothing), False, -1, True, "", Nothing)
            End If
            ' A new HYDROID is taken from the watershed workspace for the pour point.
            iCHydroID = pUIDGen.GetNextID(pWorkspace, "HYDROID")

            If Not pPntFieldHYDROID.index < 0 Then
                pPWaterfeature.Value(pPntFieldHYDROID.index) = iCHydroID ' HydroID
            End If

            If checkLinearRef = True Then
                ' Projection is needed for the tolerance only when the watershed and linear
                ' reference references have different names.
                If Not pSWSRef2 Is Nothing And Not pSpatialReference0 Is Nothing Then
                    If pSWSRef2.Name <> pSpatialReference0.Name Then
                        bFlexibleCheck = True
                    End If
                End If

                Dim ipDPPoint As ESRI.ArcGIS.Geometry.IPoint
                ' pPointCol carries the pour point's coordinates; it is the point searched for the
                ' nearest reach.
                ipDPPoint = pPWaterfeature.ShapeCopy

                pPointCol = New ESRI.ArcGIS.Geometry.Point
                pPointCol.PutCoords(ipDPPoint.X, ipDPPoint.Y)

                ' The distance check runs in the linear reference class's spatial reference. A
                ' horizontal offset of dCellSize × pCleanupThreshold is projected there and
                ' measured; in the same reference it is the search distance as it stands. For
                ' example, 30 × 10 gives a 300-unit offset before projection.
                If bFlexibleCheck = True Then
                    pPointCol.SpatialReference = pSWSRef2

                    ApHydro.GeometryHelper.projectGeo(pPointCol, pSpatialReference0, "", "")

                    pToPointCol = New ESRI.ArcGIS.Geometry.Point
                    pToPointCol.PutCoords(pNewPoint.X + dCellSize * pCleanupThreshold, pNewPoint.Y)
                    pToPointCol.SpatialReference = pSWSRef2

                    ApHydro.GeometryHelper.projectGeo(pToPointCol, pSpatialReference0, "", "")

                    Dim dcentralPP As ESRI.ArcGIS.Geometry.IPolyline
                    dcentralPP = New ESRI.ArcGIS.Geometry.Polyline
                    dcentralPP.SpatialReference = pSpatialReference0
                    dcentralPP.FromPoint = pPointCol
                    dcentralPP.ToPoint = pToPointCol

                    distanceDeviation = dcentralPP.Length
                Else
                    distanceDeviation = dCellSize * pCleanupThreshold
                End If
                ' GetLinearReference returns the nearest reach within the distance, together with
                ' the located point on it; the reach code comes from the LinearRefCode field and
                ' the measure comes from the located point's M value.
                pNearestFeature = ApHydro.GeometryHelper.GetLinearReference(pPointCol, pFClassLinearRef1, distanceDeviation, dDistanceFromCurve, pNewPoint1)

                If Not pNearestFeature Is Nothing Then

                    sPoinStr = pNearestFeature.Value(CInt(LinearRefMeasureIndex))
                    dDistanceAlongCurve = pNewPoint1.M

                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "WSHDREACHCODE", sPoinStr, False)
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "WSHDMEASURE", dDistanceAlongCurve, False)
                End If


                If Not pNearestFeature Is Nothing Then
                    ap_progMgr.pUtils.SetValue(pPWaterfeature, pPntFieldREACHCODE.Name, sPoinStr)
                    ' A NaN measure, whose string form is "NaN", is not written; the reach code is
                    ' still stored.
                    If UCase(dDistanceAlongCurve.ToString) <> "NAN" Then
                        ap_progMgr.pUtils.SetValue(pPWaterfeature, pPntFieldMEASURE.Name, dDistanceAlongCurve)
                    End If
                End If
            End If

            ' The point is stored now and stored again after its DRAINID is known.
            pPWaterfeature.Store()

            ' store polygon to the watershed layer 
            pPolyFeature = fcWatershed.CreateFeature
            CType(pPolyFeature, IRowSubtypes).InitDefaultValues()
            pPolyFeature.Shape = geomDelineatedWsh

            If Not pFieldCUNAME.index < 0 Then
                pPolyFeature.Value(pFieldCUNAME.index) = sDateTimeAsString
            End If

            If Not pFieldDESC.index < 0 Then
                pPolyFeature.Value(pFieldDESC.index) = "W" & HucIndex
            End If

            ap_progMgr.pUtils.SetValue(pPolyFeature, "HUCID", HucIndex)

            ' using the same iCHydroID
            iCHydroID = iCHydroID - 1

            If Not pFieldHYDROID.index < 0 Then
                pPolyFeature.Value(pFieldHYDROID.index) = iCHydroID ' HydroID
            End If
            ' GLOBALWSHD starts at 1 and is set to 0 later if a merged global watershed is
            ' created.
            If Not pFieldGLOBALWSHD.index < 0 Then
                pPolyFeature.Value(pFieldGLOBALWSHD.index) = 1
            End If
            If Not pFieldEDITED Is Nothing Then
                If Not pFieldEDITED.index < 0 Then
                    pPolyFeature.Value(pFieldEDITED.index) = 0
                End If
            End If
            If Not Trim(sIndex_Exclude) = "" Then
                If Not pFieldWARNINGMSG Is Nothing Then
                    If Not pFieldWARNINGMSG.index < 0 Then
                        ' Warning text longer than the field is truncated; for example, an
                        ' 80-character warning in a 50-wide field keeps its first 50 characters.
                        If Len(sIndex_Exclude) > pFieldWARNINGMSG.FieldWidth Then
                            pPolyFeature.Value(pFieldWARNINGMSG.index) = Microsoft.VisualBasic.Left(sIndex_Exclude, pFieldWARNINGMSG.FieldWidth)
                        Else
                            pPolyFeature.Value(pFieldWARNINGMSG.index) = sIndex_Exclude
                        End If
                    End If
                End If
            End If
            If Not pFieldExcludeCode Is Nothing Then
                If Not pFieldExcludeCode.index < 0 Then
                    pPolyFeature.Value(pFieldExcludeCode.index) = excludeDirCode
                End If
            End If

            pPolyFeature.Store()


            ' DRAINID is copied from the HYDROID stored on the polygon, so the polygon drains to
            ' itself until a merged watershed replaces the value.
            If Not pFieldHYDROID.index < 0 Then
                hydroID = pPolyFeature.Value(pFieldHYDROID.index)
                If Not pFieldDRAINID.index < 0 Then
                    pPolyFeature.Value(pFieldDRAINID.index) = hydroID
                End If
            End If

            pPolyFeature.Store()

            ' get the new Feature object ID
            lOIDofFeature = pPolyFeature.OID

            ' The pour point's DRAINID is set to the polygon's HYDROID.
            If Not pPntFieldDRAINID.index < 0 And pFieldHYDROID.index > 0 Then
                pPWaterfeature.Value(pPntFieldDRAINID.index) = pPolyFeature.Value(pFieldHYDROID.index)
            End If

            pPWaterfeature.Store()

            ' PNTOID and LOID report the pour point's and the delineated polygon's object IDs.
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "PNTOID", pPWaterfeature.OID, True)
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "LOID", pPolyFeature.OID, True)

            ' HUC junction and edge classes are optional and come from the global workspace;
            ' without the edge class the upstream merge is skipped and only a log entry is
            ' written.
            pAplayerCur = ApFramework.ApConfigBasic.HashtableGetValue(htParams, "HUCJunction", Nothing, True)
            If Not pAplayerCur Is Nothing Then
                hucJunctionFC = ap_progMgr.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(pAplayerCur.Name))
            End If
            pAplayerCur = ApFramework.ApConfigBasic.HashtableGetValue(htParams, "HUCEdge", Nothing, True)
            If Not pAplayerCur Is Nothing Then
                hucEdgeFC = ap_progMgr.pUtils.OpenFeatureClass(ipGlobalWorkspace, Trim(pAplayerCur.Name))
            End If

            'add update Watersheds layers
            lWBOid = -1
            If Not hucEdgeFC Is Nothing Then
                sNetworkName = ApFramework.ApConfigBasic.HashtableGetString(htParams, "NetworkName", "")
                ' The geometric network is looked up by NetworkName in the global workspace; if it
                ' is not found, no closest edge is searched and no merge follows.
                pDataset = ApHydro.ApConfig.GetpDataset(ipGlobalWorkspace, sNetworkName, esriDatasetType.esriDTAny)
                If Not pDataset Is Nothing Then
                    pNetworkClass = CType(pDataset, IGeometricNetwork)

                    pTopoOp = geomPourPoint

                    Try
                        dSearchToleranceDistance = ApFramework.ApConfigBasic.HashtableGetDouble(htParams, "SearchToleranceNumCells", 0)
                    Catch ex As Exception
                        dSearchToleranceDistance = 0.5
                    End Try


                    ' For example, 0.5 cells at a 30-unit cell size gives a 15-unit radius for
                    ' finding the closest network edge to the pour point.
                    longSearchToleranceDistance = dSearchToleranceDistance * dCellSize

                    pClosestEdge = GetClosestFeature(geomPourPoint, hucEdgeFC, longSearchToleranceDistance, dDistanceFromCurve)

                    If (iDebugLevel And 2) = 2 Then
                        If Not pClosestEdge Is Nothing Then
                            Write2Log("doDelineationWork: Closest edge oid " & pClosestEdge.OID, False, -1, True, "", Nothing)
                        Else
                            Write2Log("doDelineationWork: No closest edge found within search distance ", False, -1, True, "", Nothing)
                        End If
                    End If

                End If
                If Not hucEdgeFC Is Nothing Then
                    pWSFeaturesSet = New ApFramework.dCollection
                    If Not pClosestEdge Is Nothing Then
                        ' Both a relationship name and the relationship class in the global
                        ' workspace are needed to collect related upstream watersheds; otherwise
                        ' only a log entry is written.
                        sRelationshipName = htParams("RelationshipName")
                        If sRelationshipName <> "" Then
                            Dim pRelationshipClass As IRelationshipClass
                            Dim pDEnum As DictionaryEntry
                            Dim pRelatedSet As ISet
                            Dim pRelatedPntFeature As IFeature
                            Dim cout As Integer = 1
                            pDataset = ApHydro.ApConfig.GetpDataset(ipGlobalWorkspace, sRelationshipName, esriDatasetType.esriDTAny)
                            pRelationshipClass = pDataset
                            If Not pRelationshipClass Is Nothing Then

                                Dim pPoint1 As IPoint
                                Dim pPoint2 As IPoint

                                ' A fresh point copies the pour point's coordinates as the query
                                ' input, and pPoint2 is replaced so it can receive the nearest
                                ' point on the edge.
                                pPoint1 = New ESRI.ArcGIS.Geometry.Point
                                pPoint2 = geomPourPoint

                                pPoint1.X = pPoint2.X
                                pPoint1.Y = pPoint2.Y

                                pPoint2 = New ESRI.ArcGIS.Geometry.Point

                                Dim dT As Double
                                Dim bRside As Boolean

                                ' With the ratio flag set to True, dDistanceAlongCurve comes back
                                ' as a fraction of the edge length, from 0 to 1, and dT is the
                                ' distance off the edge.
                                CType(pClosestEdge.Shape, IPolyline).QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPoint1, True, pPoint2, dDistanceAlongCurve, dT, bRside)
                                If (iDebugLevel And 2) = 2 Then
                                    Write2Log("QueryPoint:" & pPoint1.X & ", " & pPoint1.Y & ": " & pPoint2.X & "," & pPoint2.Y & ", " & dDistanceAlongCurve & ", " & dT, True, t0, True, "", Nothing)
                                End If

                                ' Always find the upstream feature and all watersheds
                                lAddTo = TraceUpstream(pNetworkClass, pPoint2, pMap, esriFlowMethod.esriFMConnected, esriFlowElements.esriFEJunctions, longSearchToleranceDistance, pEnumNetEID, pEnumNetEIDEdges, True)

                                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "SelectUpstream.Count", lAddTo, False)

                                If lAddTo > 0 Then
                                    If (iDebugLevel And 1) = 1 Then
                                        Write2Log("doDelineationWork: before merge with upstream hucs lSelectUpstream= " & lAddTo, True, t0, True, "", Nothing)
                                    End If

                                    Dim splittedFC As ESRI.ArcGIS.Geometry.IEnumGeometry
                                    Dim splittedGC As ESRI.ArcGIS.Geometry.ITopologicalOperator
                                    Dim tgeocol As IGeometryCollection
                                    Dim geobag As IGeometryBag
                                    ' The geometry bag is seeded with a copy of the delineated
                                    ' polygon in its own spatial reference, and each related
                                    ' upstream shape is added to it.
                                    geobag = New GeometryBag
                                    geobag.SpatialReference = pPolyFeature.ShapeCopy.SpatialReference
                                    tgeocol = geobag
                                    tgeocol.AddGeometry(pPolyFeature.ShapeCopy)

                                    Dim myDictEnumerator As IDictionaryEnumerator
                                    ' Each traced junction is mapped to its HUC junction feature,
                                    ' and every object related to it contributes its shape and its
                                    ' OID. The OIDs are joined with commas; for example, related
                                    ' OIDs 12 and 40 give "12,40".
                                    myDictEnumerator = GetNetFeatures(pNetworkClass, pEnumNetEID, hucJunctionFC, True).GetEnumerator

                                    While myDictEnumerator.MoveNext
                                        pDEnum = myDictEnumerator.Current
                                        pRelFeature = pDEnum.Value

                                        pRelatedSet = pRelationshipClass.GetObjectsRelatedToObject(pRelFeature)
                                        pRelatedSet.Reset()
                                        If pRelatedSet.Count > 0 Then
                                            pRelatedPntFeature = pRelatedSet.Next
                                            While Not pRelatedPntFeature Is Nothing
                                                pGeoPolyHu = pRelatedPntFeature.ShapeCopy
                                                tgeocol.AddGeometry(pGeoPolyHu)

                                                If cout = 1 Then
                                                    listRelFeature = pRelatedPntFeature.OID
                                                Else
                                                    listRelFeature = listRelFeature & "," & pRelatedPntFeature.OID
                                                End If

                                                cout = cout + 1

                                                pRelatedPntFeature = pRelatedSet.Next()
                                            End While
                                        End If

                                    End While

                                    If (iDebugLevel And 1) = 1 Then
                                        Write2Log("doDelineationWork: merge with upstream hucs before union", True, t0, True, "", Nothing)
                                    End If

                                    If Not Nothing Is tgeocol Then
                                        ' A union is built only when something besides the seed
                                        ' polygon was added; otherwise no merged feature is
                                        ' created.
                                        If tgeocol.GeometryCount > 1 Then
                                            'Union GeometryBag
                                            splittedFC = geobag
                                            splittedGC = New ESRI.ArcGIS.Geometry.Polygon
                                            splittedGC.ConstructUnion(splittedFC)
                                            pNewPWaterShedA = splittedGC
                                        End If
                                    End If
                                    If (iDebugLevel And 1) = 1 Then
                                        Write2Log("doDelineationWork: merge with upstream hucs after union", True, t0, True, "", Nothing)
                                    End If
                                    ' end of union
                                    If Not pFieldRELATEDOIDS Is Nothing Then
                                        If Not pFieldRELATEDOIDS.index < 0 Then
                                            pPolyFeature.Value(pFieldRELATEDOIDS.index) = listRelFeature
                                            pPolyFeature.Store()
                                        End If
                                    End If

                                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "ROIDS", listRelFeature, False)

                                    If (iDebugLevel And 1) = 1 Then
                                        Write2Log("doDelineationWork: before first simplify", True, t0, True, "", Nothing)
                                    End If

                                    If Not pNewPWaterShedA Is Nothing Then

                                        ' The merged polygon is cleaned up using the same cleanup
                                        ' area as the delineation; if cleanup throws, the raw
                                        ' union is used.
                                        Dim pNewPWPolygon As IPolygon
                                        pNewPWFeature = fcWatershed.CreateFeature
                                        CType(pNewPWFeature, IRowSubtypes).InitDefaultValues()
                                        Try
                                            pNewPWPolygon = pNewPWaterShedA

                                            If (iDebugLevel And 1) = 1 Then
                                                Write2Log("doDelineationWork: before polygon cleanup", True, t0, True, "", Nothing)
                                            End If
                                            pNewPWPolygon = polygonCleanUpWithThreshold(pNewPWPolygon, CleanupArea)
                                            If (iDebugLevel And 1) = 1 Then
                                                Write2Log("doDelineationWork: after polygon cleanup", True, t0, True, "", Nothing)
                                            End If
                                        Catch ex As Exception
                                            pNewPWPolygon = pNewPWaterShedA
                                        End Try
                                        If (iDebugLevel And 1) = 1 Then
                                            Write2Log("doDelineationWork: after cleanup", True, t0, True, "", Nothing)
                                        End If
                                        pNewPWFeature.Shape = pNewPWPolygon


                                        ' When points are merged with their immediate upstream neighbors,
                                        ' the new Watershed is related to the delineated watershed.
                                        If Not pFieldRELATEDOIDS Is Nothing Then
                                            If pFieldRELATEDOIDS.index > 0 Then
                                                pNewPWFeature.Value(pFieldRELATEDOIDS.index) = lOIDofFeature
                                            End If

                                        End If

                                        If Not pFieldCUNAME.index < 0 Then
                                            pNewPWFeature.Value(pFieldCUNAME.index) = sDateTimeAsString
                                        End If
                                        If Not pFieldDESC.index < 0 Then
                                            pNewPWFeature.Value(pFieldDESC.index) = "GW" & HucIndex
                                        End If

                                        ' The merged feature becomes the global watershed and the
                                        ' delineated polygon is demoted to GLOBALWSHD 0.
                                        If Not pFieldGLOBALWSHD Is Nothing Then
                                            If Not pFieldGLOBALWSHD.index < 0 Then
                                                pNewPWFeature.Value(pFieldGLOBALWSHD.index) = 1 'Globalwatershed
                                                pPolyFeature.Value(pFieldGLOBALWSHD.index) = 0 'Delineated watershed
                                            End If
                                        End If
                                        If Not pFieldEDITED Is Nothing Then
                                            If Not pFieldEDITED.index < 0 Then
                                                pNewPWFeature.Value(pFieldEDITED.index) = 0
                                            End If
                                        End If
                                        If Not Trim(sIndex_Exclude) = "" Then
                                            If Not pFieldWARNINGMSG Is Nothing Then
                                                If Not pFieldWARNINGMSG.index < 0 Then
                                                    If Len(sIndex_Exclude) > pFieldWARNINGMSG.FieldWidth Then
                                                        pNewPWFeature.Value(pFieldWARNINGMSG.index) = Microsoft.VisualBasic.Left(sIndex_Exclude, pFieldWARNINGMSG.FieldWidth)
                                                    Else
                                                        pNewPWFeature.Value(pFieldWARNINGMSG.index) = sIndex_Exclude
                                                    End If
                                                End If
                                            End If
                                        End If
                                        If Not pFieldExcludeCode Is Nothing Then
                                            If Not pFieldExcludeCode.index < 0 Then
                                                pNewPWFeature.Value(pFieldExcludeCode.index) = excludeDirCode
                                            End If
                                        End If

                                        ' The merged watershed takes a fresh HYDROID from the same
                                        ' workspace, requested with an extra argument of 2.
                                        iCHydroID = pUIDGen.GetNextID(pWorkspace, "HYDROID", 2)


                                        pNewPWFeature.Value(pFieldHYDROID.index) = iCHydroID

                                        pNewPWFeature.Store()

                                        pPolyFeature.Store()

                                        ' get the merged Feature object ID
                                        lWBOid = pNewPWFeature.OID

                                        ' The merged feature, the delineated polygon and the pour
                                        ' point all end up with the merged HYDROID as their
                                        ' DRAINID, so each of them refers to the global watershed.
                                        If Not pFieldHYDROID.index < 0 And Not pFieldDRAINID.index < 0 Then
                                            hydroID = pNewPWFeature.Value(pFieldHYDROID.index)
                                            pNewPWFeature.Value(pFieldDRAINID.index) = hydroID
                                            pPolyFeature.Value(pFieldDRAINID.index) = hydroID
                                        End If


                                        ap_progMgr.pUtils.SetValue(pNewPWFeature, "HUCID", HucIndex)
                                        pNewPWFeature.Store()
                                        pPolyFeature.Store()

                                        If Not pPntFieldDRAINID.index < 0 Then
                                            pPWaterfeature.Value(pPntFieldDRAINID.index) = hydroID
                                        End If

                                        pPWaterfeature.Store()

                                    End If  ' end of not pnewPWaterShedA is nothing
                                End If

                            Else
                                Write2Log("Relationship: " & sRelationshipName & " is not found in global workspace.", False, -1, True, "", Nothing)
                            End If

                        Else
                            Write2Log("No relationshipClass provided.", False, -1, True, "", Nothing)
                        End If

                    End If

                End If
            Else
                Write2Log("HUCEdge is not found.", True, -1, True, "", Nothing)
            End If
            ' On success the created features are returned. MFEATURE is the merged watershed when
            ' one exists, otherwise the delineated polygon, in which case MOID falls back to LOID.
            If lOIDofFeature > 0 Then
                'set features to return an object that delineation was OK
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "OFEATURE", pPolyFeature, False)
                ApFramework.ApConfigBasic.HashtableAddValue(htParams, "PFEATURE", pPWaterfeature, False)
                If lWBOid < 0 Then
                    lWBOid = lOIDofFeature
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "MFEATURE", pPolyFeature, False)
                Else
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "MFEATURE", pNewPWFeature, False)
                End If

            End If
            If (iDebugLevel And 2) = 2 Then
                Write2Log("MOID=" & lWBOid & ", LOID=" & lOIDofFeature & ", PntOID=" & ApFramework.ApConfigBasic.HashtableGetString(htParams, "PNTOID", ""), False, -1, True, "", Nothing)
            End If
            ' MOID stays -1 only when no merge happened and the delineated polygon's OID is not
            ' positive.
            ApFramework.ApConfigBasic.HashtableAddValue(htParams, "MOID", lWBOid, True)

        Catch ex As Exception
            ' Any earlier message is kept and the error is appended directly after it. For
            ' example, a stream grid failure adds "Delineation Error: Problem with:StreamGrid".
            If htParams Is Nothing Then
                htParams = New Hashtable
            End If
            If Not htParams Is Nothing Then
                sReturnMsg = ApFramework.ApConfigBasic.HashtableGetString(htParams, "RETURNMSG", "")
                If sReturnMsg = "" Then
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", "Delineation Error: " & ex.Message, False)
                Else
                    ApFramework.ApConfigBasic.HashtableAddValue(htParams, "RETURNMSG", sReturnMsg & "Delineation Error: " & ex.Message, True)
                End If
            End If

            ' The full exception is always logged, regardless of the debug level.
            Write2Log("ERR: ApHydroServer.ApHydroFunctions.doDelineationWork" & ex.ToString, True, -1, True, "", Nothing)
            GoTo ExitSub
        Finally
            ' Finally runs on every path, including the early jumps to ExitSub. It releases the
            ' COM objects that were opened, resets the raster analysis environment so the HUC
            ' extent is not applied to later raster work, and forces a garbage collection.
            If (iDebugLevel And 1) = 1 Then
                Write2Log("ds_doDelineationWork:", True, t0, True, "", Nothing)
            End If

            If Not pRasterProps Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterProps)
                pRasterProps = Nothing
            End If

            If Not pTempWorkSpace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTempWorkSpace)
                pTempWorkSpace = Nothing
            End If

            If Not pTCollection Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pTCollection)
                pTCollection = Nothing
            End If

            If Not pAnalysisEnvironment Is Nothing Then
                pAnalysisEnvironment.Reset()
            End If

            If Not pRasterWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterWorkspace)
                pRasterWorkspace = Nothing
            End If

            If Not pNetworkClass Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pNetworkClass)
                pNetworkClass = Nothing
            End If

            If Not iFeatureWorkspace Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(iFeatureWorkspace)
                iFeatureWorkspace = Nothing
            End If

            System.GC.Collect()

        End Try
ExitSub:

        ' The returned table is the caller's htParams unless ComputeLatLonFromPoint returned
        ' another one or the Catch had to create a new one.
        Return htParams

    End Function


End Class
