' Delineates a watershed from an input point and stores it, and separately records a snapped copy
' of a point, writing both as features into geodatabase feature classes found through tagged
' ApLayers. Each routine gathers its rasters and target classes from apLayers and reprojects the
' point into the raster's spatial reference when the names differ. It then checks the point
' against the raster, snaps it, draws new IDs from the unique ID tables in the target workspace,
' and creates features inside an edit session. Failures are written to the ByRef exMessage and
' also returned; a successful run ends without a Return, so it returns Nothing. A Finally block
' runs CleanupEditSession and releases the COM objects on every exit path, including the early
' returns.
Imports System.Windows.Forms

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoanalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Runtime.InteropServices

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ArcHydroOp
#Region "Module Level Variables"
#End Region

    ''' <summary>
    ''' Builds one watershed polygon and one watershed point from ppoint and stores them as a linked
    ''' pair. The point's DRAINID equals the polygon's HYDROID. Returns the error text, or Nothing
    ''' when both features were stored. The debug and trackcancel arguments are not read here.
    ''' </summary>
    Public Shared Function DelineateAndStoreWatershed(ByVal ppoint As IPoint, ByVal apLayers As ApLayers, _
                                                      ByVal wshdName As String, _
                                                      ByVal wshdDesc As String, _
                                                      ByVal dSnapDist As Double, ByVal iOnRiver As Integer, _
                                                      ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                                      ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String, Optional ByVal tempdir As String = "") As String

        ' Keyed results from the delineation helper; only the "POURWSH" polygon and "POURPNT"
        ' point entries are read below.
        Dim accResults As dCollection 'all the accumulation results

        Dim pWS As IWorkspace
        Dim pOutWS As IWorkspace
        Dim pFCWShdPnt As IFeatureClass
        Dim pFCWShdPoly As IFeatureClass

        Dim strMsgFlowAc As String 'used to return messages
        Dim ds As Double 'a util variable
        Dim strFCOutWshdPnt As String 'a util variable
        Dim strFCOutWshdPoly As String 'a util variable
        Dim tt As Long 'used to computation time
        Dim ttStart As Long 'used to store when the process started
        Dim strMessage As String

        Dim boolTemp As Boolean
        Dim pUtil As IGPUtilities2

        Dim pFeatWshdPnt As IFeature
        Dim pFeatWshdPoly As IFeature
        Dim oPUIDs As ApUIDGen
        Dim intNewHydroID As Integer
        Dim intNewFeatID As Integer
        ' Starts False so that an early Return before any edit session still reaches the Finally
        ' cleanup with a no-error flag.
        Dim hasEditError As Boolean = False

        ' Now.Ticks counts 100-nanosecond units, which is why the progress messages below pass
        ' 10000000 to turn elapsed ticks into seconds.
        ttStart = Now.Ticks
        tt = Now.Ticks

        Try

            pUtil = New GPUtilitiesClass

            'get the fdr grid.
            Dim apLayFdr As ApLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            Dim pRLayerFdr As IRasterLayer = apLayFdr.pLayer
            Dim pInGrid As IGeoDataset = pRLayerFdr.Raster
            Dim apLayStrm As ApLayer = apLayers.GetApLayerByTagName("StreamGrid")
            Dim pRLayerStream As IRasterLayer = apLayStrm.pLayer
            ' The snap raster is optional here: when the SnapStreamGrid layer has no layer object,
            ' snapping falls back to the plain stream grid. Delineation itself always receives the
            ' plain stream grid.
            Dim pSnapStream As IRasterLayer = apLayers.GetApLayerByTagName("SnapStreamGrid").pLayer
            Dim plyrStream As IGeoDataset
            If pSnapStream Is Nothing Then
                plyrStream = pRLayerStream.Raster
            Else
                plyrStream = pSnapStream.Raster
            End If

            'get the catchment layer
            Dim apLayCat As ApLayer = apLayers.GetApLayerByTagName("Catchment")
            ' The catchment and adjoint catchment classes, with their GRIDID field names, are
            ' handed to the delineation helper so it can match raster cells to catchments.
            Dim pFCCat As IFeatureClass = CType(apLayCat.pLayer, IFeatureLayer).FeatureClass
            Dim pFldCatGRID As ApField = apLayCat.Fields.GetApFieldByTagName("GRIDID")

            'get the adjoint catchment layer
            Dim apLayACat As ApLayer = apLayers.GetApLayerByTagName("AdjointCatchment")
            Dim pFCAdjointCatchment As IFeatureClass = CType(apLayACat.pLayer, IFeatureLayer).FeatureClass
            Dim pFldACatGRID As ApField = apLayACat.Fields.GetApFieldByTagName("GRIDID")

            'get watershed polygon layer
            Dim apLayWshd As ApLayer = apLayers.GetApLayerByTagName("Watershed")
            Dim pLyrWshd As IFeatureLayer = apLayWshd.pLayer
            ' Reading FeatureClass from a broken or absent layer may throw, so any exception is
            ' treated as "no class" and the class is opened from its stored data path instead.
            Try
                If pLyrWshd IsNot Nothing Then pFCWShdPoly = pLyrWshd.FeatureClass
            Catch ex As Exception
                pFCWShdPoly = Nothing
            End Try
            If pFCWShdPoly Is Nothing Then pFCWShdPoly = pUtil.OpenFeatureClassFromString(apLayWshd.FullDataPathFC)
            ' Field indexes must be refreshed against the class actually opened, because the
            ' .index values read later decide which columns CreateFeature rows are written to.
            apLayWshd.Fields.UpdateFieldsIndex(pFCWShdPoly)
            Dim fldWShedName As ApField = apLayWshd.Fields.GetApFieldByTagName("NAME")
            Dim fldWshedHydroID As ApField = apLayWshd.Fields.GetApFieldByTagName("HYDROID")

            'get watershed point layer
            Dim apLayWShdPnt As ApLayer = apLayers.GetApLayerByTagName("WatershedPoint")
            Dim pLyrWshdPnt As IFeatureLayer = apLayWShdPnt.pLayer
            Try
                If pLyrWshdPnt IsNot Nothing Then pFCWShdPnt = pLyrWshdPnt.FeatureClass
            Catch ex As Exception
                pFCWShdPnt = Nothing
            End Try
            If pFCWShdPnt Is Nothing Then pFCWShdPnt = pUtil.OpenFeatureClassFromString(apLayWShdPnt.FullDataPathFC)
            apLayWShdPnt.Fields.UpdateFieldsIndex(pFCWShdPnt)

            Dim fldWShedPntName As ApField = apLayWShdPnt.Fields.GetApFieldByTagName("NAME")
            Dim fldWShedPntDescp As ApField = apLayWShdPnt.Fields.GetApFieldByTagName("DESCRIPTION")
            Dim fldWShedPntHID As ApField = apLayWShdPnt.Fields.GetApFieldByTagName("HYDROID")
            Dim fldWShedPntDrainID As ApField = apLayWShdPnt.Fields.GetApFieldByTagName("DRAINID")

            ' The point's reference is compared with the flow-direction grid's reference, since
            ' every raster step below works in the grid's coordinates.
            Dim pSpRefPnt As ISpatialReference2 = CType(ppoint.SpatialReference, ISpatialReference2)
            Dim pSpRefStream As ISpatialReference = pInGrid.SpatialReference
            Dim pPntProj As IPoint = ppoint

            'log progress
            If messages IsNot Nothing Then
                ' Only the lowest bit of the debug level turns on timing messages: a level of 3
                ' gives 3 And 1 = 1 and logs, while 2 gives 0 and stays silent.
                If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                    strMsgFlowAc = "Done collecting all inputs. ddt=" & ApConfigBasic.GetDSMsg(tt, -1, 10000000, "0.00", "s")
                    messages.AddMessage(strMsgFlowAc)
                    ApHydroConfig.WriteMsg(strMsgFlowAc, ttStart, tt)
                    tt = Now.Ticks
                End If
            End If

            'do the projection if necessary
            If Not pSpRefPnt Is Nothing And Not pSpRefStream Is Nothing Then
                ' Reprojection is triggered by a difference in reference names only. The original
                ' ppoint is passed with the target and source references, and the projected copy
                ' replaces pPntProj.
                If pSpRefPnt.Name <> pSpRefStream.Name Then
                    pPntProj = GeometryHelper.doProjection(ppoint, pSpRefStream, pSpRefPnt)
                End If
            End If

            If messages IsNot Nothing Then
                If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                    strMsgFlowAc = "Done. projection.  ddt=" & ApConfigBasic.GetDSMsg(tt, -1, 10000000, "0.00", "s")
                    messages.AddMessage(strMsgFlowAc)
                    tt = Now.Ticks
                End If
            End If

            'Check to make sure the point is within the raster being used. If not, the tool will fail.
            Dim pTestIDresults As IArray = CType(pRLayerFdr, ESRI.ArcGIS.Carto.IIdentify).Identify(CType(pPntProj, ESRI.ArcGIS.Geometry.IGeometry))
            If pTestIDresults Is Nothing Then
                exMessage = "Point: x = " & pPntProj.X & ", y = " & pPntProj.Y & " is outside of supporting data for delineation."
                Return exMessage
            End If
            Dim pTestID As ESRI.ArcGIS.Carto.IRasterIdentifyObj = CType(pTestIDresults.Element(0), ESRI.ArcGIS.Carto.IRasterIdentifyObj)
            If pTestID.MapTip = "NoData" Then
                exMessage = "Point: x = " & pPntProj.X & ", y = " & pPntProj.Y & " is outside of supporting data for delineation."
                ' A point on a NoData cell sets exMessage and returns it, like the other failures.
                Return exMessage
            End If

            ' An empty tempdir means the default temporary raster workspace. A file geodatabase
            ' named AHTemp.gdb there is opened or created as scratch space for snapping.
            If tempdir = "" Then tempdir = RasterHelper.GetTempRasterWorkspace
            Dim ugenP As New ApUtilsGen
            Dim pScratchWS As IWorkspace = ugenP.Try2OpenOrCreateFileGDB(tempdir, "AHTemp.gdb", 0, boolTemp)

            Dim pNewPnt As IPoint
            ' A snap distance of 0 keeps the projected point as is. Any other value moves it onto
            ' the chosen stream raster within that distance, with iOnRiver passed through to the
            ' snapping routine.
            If dSnapDist = 0 Then     'no need to do snapping if the snap distance is zero
                pNewPnt = pPntProj
            Else
                pNewPnt = RasterHelper.SnapToGrid(pPntProj, plyrStream, dSnapDist, pScratchWS, iOnRiver)
            End If

            If messages IsNot Nothing Then
                If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                    strMsgFlowAc = "Done perform snapping. ddt=" & ApConfigBasic.GetDSMsg(tt, -1, 10000000, "0.00", "s")
                    messages.AddMessage(strMsgFlowAc)
                    tt = Now.Ticks
                End If
            End If

            ' Runs the delineation from the snapped point. strMsgFlowAc and ds are passed along,
            ' and a Nothing result is reported with whatever text strMsgFlowAc holds after the
            ' call.
            accResults = GeometryHelper.WshDelineationFromPointAndAdjointCatchment(pRLayerFdr, apLayFdr.FullDataPathFC, pRLayerStream, _
                                        pNewPnt, pFCCat, pFCAdjointCatchment, pFldCatGRID.Name, pFldACatGRID.Name, _
                                        strMsgFlowAc, ds, messages)
            If accResults Is Nothing Then
                exMessage = "The delineation did not return any shape."
                If strMsgFlowAc <> "" Then exMessage = exMessage & vbNewLine & strMsgFlowAc
                Return exMessage
            End If

            ' The stored point is the pour point returned by delineation, not pNewPnt, so the
            ' saved location can differ from both the input and the snapped point.
            Dim pPolyWshd As IGeometry = accResults.GetValue("POURWSH")
            Dim ipNewPnt As IGeometry = accResults.GetValue("POURPNT")
            If ipNewPnt Is Nothing Then
                exMessage = "The delineation did not return any point."
                If strMsgFlowAc <> "" Then exMessage = exMessage & vbNewLine & strMsgFlowAc
                Return exMessage
            End If

            tt = Now.Ticks

            'begin editing
            pWS = CType(pFCWShdPoly, IDataset).Workspace

            ' Names of the ID tables and their columns, used so CreateUniqueIdTables can make sure
            ' the HydroID bookkeeping exists in the watershed workspace before any ID is drawn.
            Dim pTabAhIds As String = ApConfigWork.C_HYDROIDTABLENAME
            Dim pTabUniqIds As String = ApConfigWork.C_LAYERKEYTABLENAME
            Dim UIDpLayKeyFN As String = "LAYERKEY"
            Dim UIDlayGenIDFN As String = "LASTID"
            Dim UIDlayNameFN As String = "LAYERNAME"
            Dim UIDcatHydroIDFN As String = "IDNAME"
            Dim UIDcatFeatIDpFN As String = "IDFLDNAME"
            Dim origIDlayerFN As String = ""
            Dim origIDfldFN As String = ""
            Dim createdNewTable As Boolean

            createdNewTable = CreateUniqueIdTables(pWS, pTabAhIds, pTabUniqIds, UIDpLayKeyFN, UIDlayGenIDFN, _
                                           UIDlayNameFN, UIDcatHydroIDFN, UIDcatFeatIDpFN, origIDlayerFN, origIDfldFN)

            If oPUIDs Is Nothing Then oPUIDs = CType(CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen"), ApUIDGen)
            If Not oPUIDs Is Nothing Then
                ' Two IDs are drawn from the same "HYDROID" sequence. If the calls return 101 and
                ' 102, the point gets DRAINID 101 and HYDROID 102, and the polygon gets HYDROID
                ' 101, which links the pair.
                intNewFeatID = oPUIDs.GetNextID(pWS, "HYDROID")
                intNewHydroID = oPUIDs.GetNextID(pWS, "HYDROID")
            End If


            ' A negative ID only produces a warning; the features are still created with those
            ' values.
            If intNewHydroID < 0 Or intNewFeatID < 0 Then
                If Not messages Is Nothing Then messages.AddWarning("HydroIDs were not correctly assigned.")
            End If

            ' The edit session is opened on the polygon class, and both the point and the polygon
            ' are created and stored inside it.
            pUtil.SetupEditSession(CType(pFCWShdPoly, IClass))

            pFeatWshdPnt = pFCWShdPnt.CreateFeature()
            pFeatWshdPnt.Shape = ipNewPnt
            pFeatWshdPnt.Value(fldWShedPntDrainID.index) = intNewFeatID
            pFeatWshdPnt.Value(fldWShedPntHID.index) = intNewHydroID
            ' NAME and DESCRIPTION are optional columns, written only when their index is found (>
            ' -1). DRAINID and HYDROID are written without that check.
            If fldWShedPntName.index > -1 Then pFeatWshdPnt.Value(fldWShedPntName.index) = wshdName
            If fldWShedPntDescp.index > -1 Then pFeatWshdPnt.Value(fldWShedPntDescp.index) = wshdDesc
            pFeatWshdPnt.Store()

            pFeatWshdPoly = pFCWShdPoly.CreateFeature()
            pFeatWshdPoly.Shape = pPolyWshd
            pFeatWshdPoly.Value(fldWshedHydroID.index) = intNewFeatID
            If fldWShedName.index > -1 Then pFeatWshdPoly.Value(fldWShedName.index) = wshdName
            pFeatWshdPoly.Store()

            ' Closes the session without an error flag on success. The Finally block calls
            ' CleanupEditSession again with hasEditError, which is still False at that point.
            pUtil.CleanupEditSession(False)
            hasEditError = False

        Catch ex As Exception
            ' Any exception during gathering, delineation or editing lands here. The flag makes
            ' the Finally cleanup run with the error case, and the exception text becomes the
            ' return value.
            hasEditError = True
            exMessage = ex.Message
            Return exMessage
        Finally
            If Not pUtil Is Nothing Then pUtil.CleanupEditSession(hasEditError)
            If Not pWS Is Nothing Then
                ' Releasing these COM objects explicitly frees the workspace and feature class
                ' references as soon as the call ends, instead of when garbage collection runs.
                Marshal.ReleaseComObject(pWS)
                pWS = Nothing
            End If
            If Not pFeatWshdPnt Is Nothing Then
                Marshal.ReleaseComObject(pFeatWshdPnt)
                pFeatWshdPnt = Nothing
            End If
            If Not pFeatWshdPoly Is Nothing Then
                Marshal.ReleaseComObject(pFeatWshdPoly)
                pFeatWshdPoly = Nothing
            End If
            If Not pFCWShdPoly Is Nothing Then
                Marshal.ReleaseComObject(pFCWShdPoly)
                pFCWShdPoly = Nothing
            End If
            If Not pFCWShdPnt Is Nothing Then
                Marshal.ReleaseComObject(pFCWShdPnt)
                pFCWShdPnt = Nothing
            End If
        End Try

    End Function


    ''' <summary>
    ''' Snaps ppoint onto the SnapStreamGrid raster and stores the result as one new feature in the
    ''' SnapPoint class. ppointHID is recorded as FEATUREID, and rows with that FEATUREID are
    ''' deleted first when snappointcountinit is positive. Returns exception text, or Nothing on
    ''' success.
    ''' </summary>
    Public Shared Function DoSnapPoint(ByVal ppoint As IPoint, ByVal apLayers As ApLayers, _
                                       ByVal ppointHID As Long, ByVal snapOn As Integer, _
                                       ByVal dSnapDist As Double, ByVal iOnRiver As Integer, _
                                       ByVal debug As Integer, ByRef trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel, _
                                       ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages, ByRef exMessage As String, _
                                       Optional ByVal tempdir As String = "", Optional ByVal snappointcountinit As Integer = 0) As String

        Dim pWS As IWorkspace
        Dim pSnapPointFC As IFeatureClass

        Dim strMsgFlowAc As String 'used to return messages
        Dim ds As Double 'a util variable
        Dim tt As Long 'used to computation time
        Dim ttStart As Long 'used to store when the process started

        Dim boolTemp As Boolean
        Dim pUtil As IGPUtilities2

        Dim pSnapPointFeat As IFeature
        Dim oPUIDs As ApUIDGen
        Dim intNewHydroID As Integer
        Dim hasEditError As Boolean = False

        ttStart = Now.Ticks
        tt = Now.Ticks

        Try
            pUtil = New GPUtilitiesClass

            ' Unlike the delineation routine, this one requires the SnapStreamGrid layer; both the
            ' containment test and the snapping use it.
            Dim pSnapGrid As IRasterLayer = CType(apLayers.GetApLayerByTagName("SnapStreamGrid").pLayer, IRasterLayer)
            Dim pSnapGeoDataSet As IGeoDataset = pSnapGrid.Raster

            Dim apSnapPnt As ApLayer = apLayers.GetApLayerByTagName("SnapPoint")
            Dim pSnapLayer As IFeatureLayer = apSnapPnt.pLayer
            Try
                If pSnapLayer IsNot Nothing Then pSnapPointFC = pSnapLayer.FeatureClass
            Catch ex As Exception
                pSnapPointFC = Nothing
            End Try
            If pSnapPointFC Is Nothing Then pSnapPointFC = pUtil.OpenFeatureClassFromString(apSnapPnt.FullDataPathFC)
            ' Indexes are refreshed against the class actually opened so the field writes below
            ' hit the right columns.
            apSnapPnt.Fields.UpdateFieldsIndex(pSnapPointFC)

            Dim fldHydroID As ApField = apSnapPnt.Fields.GetApFieldByTagName("HYDROID")
            Dim fldIDnum As ApField = apSnapPnt.Fields.GetApFieldByTagName("FEATUREID")
            Dim fldSnapStatus As ApField = apSnapPnt.Fields.GetApFieldByTagName("SNAPPED")
            Dim fldDistSnapped As ApField = apSnapPnt.Fields.GetApFieldByTagName("DISTSNAPPED")
            Dim fldSnapOn As ApField = apSnapPnt.Fields.GetApFieldByTagName("SNAPON")


            Dim pSpRefPnt As ISpatialReference2 = CType(ppoint.SpatialReference, ISpatialReference2)
            Dim pSpRefStream As ISpatialReference2 = CType(pSnapGeoDataSet.SpatialReference, ISpatialReference2)
            Dim pPntProj As IPoint = ppoint
            Dim strMessage As String

            'log progress
            If messages IsNot Nothing Then
                If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                    strMsgFlowAc = "Done collecting all inputs. ddt=" & ApConfigBasic.GetDSMsg(tt, -1, 10000000, "0.00", "s")
                    messages.AddMessage(strMsgFlowAc)
                    ApHydroConfig.WriteMsg(strMsgFlowAc, ttStart, tt)
                    tt = Now.Ticks
                End If
            End If

            'do the projection if necessary
            If Not pSpRefPnt Is Nothing And Not pSpRefStream Is Nothing Then
                If pSpRefPnt.Name <> pSpRefStream.Name Then
                    pPntProj = GeometryHelper.doProjection(ppoint, pSpRefStream, pSpRefPnt)
                End If
            End If

            If messages IsNot Nothing Then
                If (ApConfigBasic.ProgDebugLevel And 1) = 1 Then
                    strMsgFlowAc = "Done. projection.  ddt=" & ApConfigBasic.GetDSMsg(tt, -1, 10000000, "0.00", "s")
                    messages.AddMessage(strMsgFlowAc)
                    tt = Now.Ticks
                End If
            End If

            'Check to make sure the point is within the raster being used. If not, the tool will fail.
            Dim pTestIDresults As IArray = CType(pSnapGrid, ESRI.ArcGIS.Carto.IIdentify).Identify(CType(pPntProj, ESRI.ArcGIS.Geometry.IGeometry))
            ' A point off the snap raster is not rejected. The message is left in exMessage while
            ' processing goes on, and the snap distance is forced to 0 so the cell-centre branch
            ' below is taken. ds is set to -9999 so DISTSNAPPED records the miss.
            If pTestIDresults Is Nothing Then
                exMessage = "Point: HydroID= " & ppointHID & " x = " & pPntProj.X & ", y = " & pPntProj.Y & " is outside of supporting data for snapping."
                dSnapDist = 0
                ds = -9999
            End If

            If tempdir = "" Then tempdir = RasterHelper.GetTempRasterWorkspace
            Dim ugenP As New ApUtilsGen
            Dim pScratchWS As IWorkspace = ugenP.Try2OpenOrCreateFileGDB(tempdir, "AHTemp.gdb", 0, boolTemp)
            Dim pOK As Boolean = True
            Dim pNewPnt As IPoint
            ' Zero or negative distances place the point at the centre of the snap raster cell it
            ' falls in.
            If dSnapDist <= 0 Then
                pNewPnt = ugenP.SnapToCellCenter(pPntProj, pSnapGeoDataSet)
            Else
                ' SnapToGrid also receives the scratch workspace, pOK and ds. ds is stored as
                ' DISTSNAPPED; it keeps -9999 for an off-raster point and 0 when this call is not
                ' made.
                pNewPnt = RasterHelper.SnapToGrid(pPntProj, pSnapGeoDataSet, dSnapDist, pScratchWS, iOnRiver, Nothing, pOK, ds)
                ' When iOnRiver is 0, the snapped location is discarded in favour of the cell
                ' centre of the projected point. For example, dSnapDist 30 with iOnRiver 0 still
                ' runs SnapToGrid, but the stored shape is the cell centre.
                If iOnRiver = 0 Then
                    pNewPnt = ugenP.SnapToCellCenter(pPntProj, pSnapGeoDataSet)
                End If
            End If

            tt = Now.Ticks

            'begin editing
            pWS = CType(pSnapPointFC, IDataset).Workspace

            Dim pTabAhIds As String = ApConfigWork.C_HYDROIDTABLENAME
            Dim pTabUniqIds As String = ApConfigWork.C_LAYERKEYTABLENAME
            Dim UIDpLayKeyFN As String = "LAYERKEY"
            Dim UIDlayGenIDFN As String = "LASTID"
            Dim UIDlayNameFN As String = "LAYERNAME"
            Dim UIDcatHydroIDFN As String = "IDNAME"
            Dim UIDcatFeatIDpFN As String = "IDFLDNAME"
            Dim origIDlayerFN As String = ""
            Dim origIDfldFN As String = ""
            Dim createdNewTable As Boolean

            createdNewTable = CreateUniqueIdTables(pWS, pTabAhIds, pTabUniqIds, UIDpLayKeyFN, UIDlayGenIDFN, _
                                           UIDlayNameFN, UIDcatHydroIDFN, UIDcatFeatIDpFN, origIDlayerFN, origIDfldFN)

            If oPUIDs Is Nothing Then oPUIDs = CType(CreateObject("ESRI.PRIREFEN.ApUniqueIDMgr.ApUIDGen"), ApUIDGen)
            ' Only one ID is drawn here; the caller's ppointHID is stored separately as FEATUREID.
            If Not oPUIDs Is Nothing Then intNewHydroID = oPUIDs.GetNextID(pWS, "HYDROID")

            If intNewHydroID < 0 Then
                If Not messages Is Nothing Then messages.AddWarning("HydroIDs were not correctly assigned.")
            End If

            pUtil.SetupEditSession(CType(pSnapPointFC, IClass))
            ' On re-runs (snappointcountinit > 0) earlier snap points for the same source are
            ' removed first. The filter is built from the field name, for example "FEATUREID=42".
            ' A source ID of -1 skips the delete, and any delete failure is ignored.
            If snappointcountinit > 0 Then
                If ppointHID <> -1 Then
                    Dim pQF As IQueryFilter
                    pQF = New QueryFilter
                    pQF.WhereClause = fldIDnum.Name & "=" & ppointHID
                    Try
                        CType(pSnapPointFC, ITable).DeleteSearchedRows(pQF)
                    Catch ex As Exception
                    End Try
                End If
            End If
            pSnapPointFeat = pSnapPointFC.CreateFeature()
            pSnapPointFeat.Shape = pNewPnt

            ' SNAPON takes the caller's snapOn flag and SNAPPED takes iOnRiver as passed in, not a
            ' result computed by the snapping step.
            pSnapPointFeat.Value(fldSnapOn.index) = snapOn
            pSnapPointFeat.Value(fldSnapStatus.index) = iOnRiver
            pSnapPointFeat.Value(fldDistSnapped.index) = ds
            pSnapPointFeat.Value(fldHydroID.index) = intNewHydroID
            pSnapPointFeat.Value(fldIDnum.index) = ppointHID
            pSnapPointFeat.Store()

            pUtil.CleanupEditSession(False)
            hasEditError = False

        Catch ex As Exception
            ' An exception here sets the error flag for the Finally cleanup and returns the
            ' message. The off-raster text set earlier is overwritten only on this path.
            hasEditError = True
            exMessage = ex.Message
            Return exMessage
        Finally
            If Not pUtil Is Nothing Then pUtil.CleanupEditSession(hasEditError)
            If Not pWS Is Nothing Then
                Marshal.ReleaseComObject(pWS)
                pWS = Nothing
            End If
            If Not pSnapPointFeat Is Nothing Then
                Marshal.ReleaseComObject(pSnapPointFeat)
                pSnapPointFeat = Nothing
            End If
            If Not pSnapPointFC Is Nothing Then
                Marshal.ReleaseComObject(pSnapPointFC)
                pSnapPointFC = Nothing
            End If

        End Try

    End Function


End Class
