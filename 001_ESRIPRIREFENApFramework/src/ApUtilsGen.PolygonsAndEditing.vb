' Extracts raster cells inside a polygon with Spatial Analyst operators. Multi-ring polygons are
' split into single-ring parts, and the per-part rasters are stitched back into one zone raster.
' GetPolygons supplies the parts to ExtractByPolygon, and PolygonCleanUp gives the fallback shape
' when any step of that extraction throws. The other members open or create file geodatabases and
' raster workspaces, and bracket edits in an edit session, with StartEditor and StopEditor used as
' a pair. Most members catch errors, write them with write2Log and return Nothing or False instead
' of rethrowing.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Namespace ESRI.PRIREFEN.ApFramework
Partial Public Class ApUtilsGen

    '/*
    '* Function: extractByPolygon
    '* Abstract: masking raster by given polygon.  parameter nBufferDist should be input when bug 9158 happen
    '*           with buffer, holes in polygon won't be excluded
    '* In:
    '*     pRaster - Raster DataSet, pPolygon - Polygon of zone
    '*     nBufferDist - buffer distance for extracted raster by polygon, default value is 6
    '*     ThresholdPCT - So the tiny islands won't concide the majority of landfills
    '* Out:
    '*   Raster DataSet of sub area.
    '*/
    Public Function ExtractByPolygon(pRaster As IGeoDataset, pPolygon As IPolygon, Optional nBufferDist As Short = 6, Optional ThresholdPCT As Double = 0) As IGeoDataset
        ' Builds the zone raster by merging per-part extractions. A single part is extracted
        ' directly. Otherwise the first positive-area part is grown by a buffer, each further
        ' positive part fills the cells still null, and hole rings are then cut back out. Any
        ' exception falls back to one extraction of the polygon reduced by PolygonCleanUp. If that
        ' fails too, whatever zone raster was built before the exception is returned, which may be
        ' Nothing.
        Dim pColl As dCollection
        Dim pTmpPolygon As IPolygon
        Dim OID As Object
        Dim pExtractOp As IExtractionOp = Nothing
        Dim pTmpRaster1 As IRaster
        Dim pTmpRaster2 As IRaster, pZoneRaster As IRaster = Nothing
        Dim i As Short
        Dim pBuffer As IPolygon
        Dim pCellSize As Double
        Dim pConOP As IConditionalOp
        Dim pMathOp As ILogicalOp
        Dim pArea As IArea
        Dim bHasHoles As Boolean
        Dim sFeatureIDs As String = ""
        Dim fBufDistance As Double
        Try
            ' Parts come back as single-ring polygons, with the longest-perimeter ring added
            ' first. A ThresholdPCT above zero drops small islands and all holes.
            pColl = GetPolygons(pPolygon, sFeatureIDs, ThresholdPCT)
            pExtractOp = New RasterExtractionOpClass
            ' One part leaves nothing to merge, so the buffer and fill logic is skipped and the
            ' part is extracted as it is.
            If pColl.Count = 1 Then
                For Each OID In pColl
                    pTmpPolygon = CType(OID, IPolygon)
                    pZoneRaster = pExtractOp.Polygon(pRaster, pTmpPolygon, True)
                    Exit For
                Next
                GoTo ReturnPoint
            End If

            bHasHoles = False
            pMathOp = New RasterMathOpsClass
            pConOP = New RasterConditionalOpClass
            ' A negative buffer count is replaced by 5 cells, not by the default of 6.
            If nBufferDist < 0 Then
                nBufferDist = 5
            End If

            '   Cal Dist value
            pCellSize = CType(pRaster, IRasterProps).MeanCellSize().X
            i = 0
            ' The buffer distance is twice the sum of the square roots of the areas of the parts
            ' after the first, so it grows with the size of the extra islands; holes, with
            ' negative area, add nothing. Example: extra parts of 10,000 and 2,500 square units
            ' give (100 + 50) * 2 = 300. With a 30-unit cell and nBufferDist 6 the floor is 180,
            ' so 300 is used.
            For Each OID In pColl
                If i <> 0 Then
                    pTmpPolygon = CType(OID, IPolygon)
                    pArea = CType(pTmpPolygon, IArea)
                    If pArea.Area > 0 Then
                        fBufDistance += pArea.Area ^ 0.5
                    End If
                End If
                i = i + 1
            Next
            fBufDistance *= 2
            If fBufDistance < nBufferDist * pCellSize Then fBufDistance = nBufferDist * pCellSize
            i = 0

            ' Builds the zone raster from the positive-area parts in collection order.
            ' Negative-area parts are holes and only set bHasHoles for the pass below.
            For Each OID In pColl
                pTmpPolygon = CType(OID, IPolygon)
                pArea = CType(pTmpPolygon, IArea)
                i = i + 1
                If pArea.Area > 0 Then
                    pTmpRaster2 = pExtractOp.Polygon(pRaster, pTmpPolygon, True)
                    If pZoneRaster Is Nothing Then
                        ' Only the first positive part gets the buffer. Cells that the exact
                        ' extraction leaves null are filled from the buffered extraction, so the
                        ' seed raster reaches out to fBufDistance around that part.
                        pBuffer = CType(CType(pTmpPolygon, ITopologicalOperator).Buffer(fBufDistance), IPolygon)
                        pTmpRaster1 = pExtractOp.Polygon(pRaster, pBuffer, True)
                        pTmpRaster2 = ConOpGP(pMathOp.IsNull(CType(pTmpRaster2, IGeoDataset)), pTmpRaster1, Nothing, "", "").CreateDefaultRaster()
                        pZoneRaster = ConOpGP(pMathOp.IsNull(CType(pTmpRaster2, IGeoDataset)), pTmpRaster1, Nothing, "", "").CreateDefaultRaster()
                    Else
                        ' Later parts only fill cells that are still null in the merged raster, so
                        ' where parts or the buffer overlap, the values already placed win.
                        pZoneRaster = ConOpGP(pMathOp.IsNull(CType(pZoneRaster, IGeoDataset)), pTmpRaster2, pZoneRaster, "", "").CreateDefaultRaster()
                    End If
                Else
                    bHasHoles = True
                End If
            Next

            'buffer or large polygon may cover some holes of small polygon, this action may remove the holes
            If bHasHoles Then
                ' Each hole ring is extracted on its own. Cells where that extraction is null keep
                ' their zone value, and the rest take the third argument, which is passed as
                ' Nothing.
                For Each OID In pColl
                    pTmpPolygon = CType(OID, IPolygon)
                    pArea = CType(pTmpPolygon, IArea)
                    ' Area < 0 picks exactly the rings the second pass skipped; rings with zero
                    ' area are skipped by both passes.
                    If pArea.Area < 0 Then
                        pTmpRaster2 = pExtractOp.Polygon(pRaster, pTmpPolygon, True)
                        pZoneRaster = ConOpGP(pMathOp.IsNull(CType(pTmpRaster2, IGeoDataset)), pZoneRaster, Nothing, "", "").CreateDefaultRaster()
                    End If
                Next
            End If
ReturnPoint:
        Catch ex As Exception
            Try
                ' PolygonCleanUp removes rings from pPolygon itself, so after this fallback the
                ' caller's polygon holds only its longest-perimeter rings.
                Dim pCleanPolygon As IPolygon = CType(PolygonCleanUp(pPolygon), IPolygon)
                pZoneRaster = pExtractOp.Polygon(pRaster, pCleanPolygon, True)
                ExtractByPolygon = CType(pZoneRaster, IGeoDataset)
            Catch ex2 As Exception
                write2Log("ApUtilsGen.extractByPolygon,-9161 " + ex.Message)
            End Try
            ' -9163 is logged for every first failure, even when the fallback extraction
            ' succeeded.
            write2Log("ApUtilsGen.extractByPolygon,-9163 " + ex.Message)
        End Try
        ' Reached on both paths; on the fallback path it repeats the value already set inside the
        ' Catch.
        ExtractByPolygon = CType(pZoneRaster, IGeoDataset)
    End Function

    ''' <summary>
    ''' Splits a polygon into one single-ring polygon per ring, keyed by ring index: the
    ''' longest-perimeter ring comes first, then the rest from the last index down. Each ring's
    ''' points are copied in order, so a hole keeps its winding and gives a negative area when
    ''' measured alone. Single-ring input, and any failure, yields a collection holding the input
    ''' polygon itself under key "0"; on failure anything already added is dropped.
    ''' </summary>
    Public Function GetPolygons(pPolygon As IPolygon, indexOfMaxPoly As String, Optional ThresholdPCT As Double = 0) As dCollection
        Dim pBaseRing As IRing
        Dim max_perimeter As Long
        Dim pGeomColl As IGeometryCollection
        Dim pPolygons As dCollection
        Dim indexOfMaxRing As Integer
        Dim pNewPoly As IPolygon, pNewPointColl As IPointCollection, pPointColl As IPointCollection
        Dim pNewPoint As IPoint
        Dim i As Integer, idx As Short
        Dim bisExluded As Boolean
        Dim iThresholdBasedOnArea As Double 'Threshold value
        Dim iThresholdPct As Double 'The threshold percentage to hide islands
        Dim pArea As IArea

        Try
            pPolygons = New dCollection
            ' ThresholdPCT is a percentage of the whole polygon's area, and zero or less switches
            ' the filter off with -1. Example: ThresholdPCT 5 on a polygon of 1,000,000 square
            ' units gives a cutoff of 50,000.
            If ThresholdPCT > 0 Then
                iThresholdPct = ThresholdPCT / 100
            Else
                iThresholdPct = -1
            End If
            If iThresholdPct > 0 Then
                pArea = pPolygon
                iThresholdBasedOnArea = pArea.Area * iThresholdPct
            End If

            pGeomColl = pPolygon
            If pGeomColl.GeometryCount > 1 Then
                'find the index of max ring
                For idx = 0 To pGeomColl.GeometryCount - 1
                    pBaseRing = pGeomColl.Geometry(idx)
                    If idx = 0 Then
                        ' Perimeters are held in a Long, so the stored maximum is rounded. On a
                        ' tie the lower index is kept, because only a strictly greater length
                        ' replaces it.
                        max_perimeter = pBaseRing.Length
                        indexOfMaxRing = idx
                    Else
                        If pBaseRing.Length > max_perimeter Then
                            indexOfMaxRing = idx
                            max_perimeter = pBaseRing.Length
                        End If
                    End If
                Next
                'do the maximum one first
                For idx = pGeomColl.GeometryCount - 1 To 0 Step -1
                    pBaseRing = pGeomColl.Geometry(idx)
                    Dim perimeter As Long
                    perimeter = pBaseRing.Length
                    If idx = indexOfMaxRing Then
                        ' The longest ring is added whatever its area, so the collection is never
                        ' empty on this path.
                        pNewPoly = New Polygon
                        pNewPointColl = pNewPoly
                        pPointColl = pBaseRing
                        For i = 0 To pPointColl.PointCount - 1
                            pNewPoint = pPointColl.Point(i)
                            pNewPointColl.AddPoint(pNewPoint)
                        Next
                        pPolygons.Add(pNewPoly, CStr(indexOfMaxRing))
                        indexOfMaxPoly = CStr(indexOfMaxRing)
                        Exit For
                    End If
                Next
                'then the rest
                For idx = pGeomColl.GeometryCount - 1 To 0 Step -1
                    pBaseRing = pGeomColl.Geometry(idx)
                    If idx <> indexOfMaxRing Then
                        pNewPoly = New Polygon
                        pNewPointColl = pNewPoly
                        pPointColl = pBaseRing
                        For i = 0 To pPointColl.PointCount - 1
                            pNewPoint = pPointColl.Point(i)
                            pNewPointColl.AddPoint(pNewPoint)
                        Next
                        bisExluded = False
                        ' bisExluded set True means the ring is added. With no threshold every
                        ' ring goes in, holes included. With a threshold, only rings whose area
                        ' exceeds the cutoff go in, and holes, with negative area, never pass a
                        ' positive cutoff.
                        If iThresholdPct < 0 Then
                            bisExluded = True
                        Else
                            If CType(pNewPoly, IArea).Area > iThresholdBasedOnArea Then
                                bisExluded = True
                            Else
                                bisExluded = False
                            End If
                        End If
                        If bisExluded Then
                            pPolygons.Add(pNewPoly, CStr(idx))
                        End If
                    End If
                Next
            Else
                ' A single-ring polygon is returned as the same object, not a copy, so later
                ' changes to it reach the caller's polygon.
                pPolygons = New dCollection
                pPolygons.Add(pPolygon, CStr(0))
                indexOfMaxPoly = CStr(0)
            End If
        Catch ex As Exception
            pPolygons = New dCollection
            pPolygons.Add(pPolygon, CStr(0))
            write2Log("getPolygons: " + ex.Message)
        End Try
        GetPolygons = pPolygons

    End Function


    'If a polygon has different number of ring,for example,one ring has holes incide. we need remain ring which has holes ,
    'remove others, for example,There is a 6 km_side and 10km_side rectangleGeometry. there is 4km_side polygon inside 6km rectangle.
    'Output polygon is (10km_side rectangle and 6km_side rectangle).
    'waitfor the one that is complex.
    'After this function only the rings with the longest perimeter remain in the given polygon
    '* In:
    '*     pGeom - polygon geometry
    '* Out:
    '*   the cleaned polygon
    Public Function PolygonCleanUp(pGeom As IGeometry) As IGeometry
        ' Keeps only the rings whose perimeter, rounded to Integer, equals the largest, and
        ' removes the rest from the input geometry in place; the returned polygon is that same
        ' object. Rings that round to the same length all stay: lengths 40000.4 and 40000.2 both
        ' become 40000. A length outside the Integer range throws, which is logged, and the
        ' polygon is returned as far as the removal got.
        Dim pPolygon As IPolygon = Nothing
        Dim pBaseRing As IRing
        Dim pGeomColl As IGeometryCollection
        Dim i As Integer, max_perimeter As Integer
        Try
            pPolygon = CType(pGeom, IPolygon)
            pGeomColl = pPolygon
            If pGeomColl.GeometryCount > 1 Then
                'find the index of max ring
                For i = 0 To pGeomColl.GeometryCount - 1
                    pBaseRing = pGeomColl.Geometry(i)
                    If i = 0 Then
                        max_perimeter = pBaseRing.Length
                    Else
                        If pBaseRing.Length > max_perimeter Then
                            max_perimeter = pBaseRing.Length
                        End If
                    End If
                Next
                'remove others
                For i = pGeomColl.GeometryCount - 1 To 0 Step -1
                    pBaseRing = pGeomColl.Geometry(i)
                    Dim perimeter As Integer
                    perimeter = pBaseRing.Length
                    If perimeter <> max_perimeter Then
                        pGeomColl.RemoveGeometries(i, 1)
                    End If
                Next
            End If
        Catch ex As Exception
            write2Log("PolygonCleanUp,-9332 " + ex.Message)
        End Try
        PolygonCleanUp = pPolygon

    End Function

    'If a polygon has different number of ring,for example,one ring has holes incide. we need remain ring which doesn't contain any holes,
    'remove others, for example,There is a 6 km_side and 10km_side rectangleGeometry. there is 4km_side polygon inside 6km rectangle.
    'Output polygon is (10km_side rectangle and 4km_side polygon).
    'waitfor the one that is complex.
    'In:
    '   pPolygon - polygon
    'Out:
    '   number of removed rings, -1 on error
    Public Function PolygonCleanUpInternal(pPolygon As IGeometry) As Short
        ' Removes, in place, every ring that gives a negative area when copied into a polygon of
        ' its own, which drops holes and keeps outer rings. It returns how many rings it removed.
        ' Single-ring input returns 0 and is left untouched. On error -1 is returned, but rings
        ' removed before the error stay removed.
        Dim pEliminatePolygon As IPolygon
        Dim pGeomColl As IGeometryCollection
        Dim idx As Short
        Dim iPtIndex As Integer
        Dim pPointCollection, pTmpPointColl As IPointCollection
        Dim pPoint As IPoint
        Dim cntEliminated As Short
        Try
            pGeomColl = pPolygon
            If pGeomColl.GeometryCount > 1 Then
                ' Reverse order keeps the unvisited indices valid as rings are removed.
                For idx = pGeomColl.GeometryCount - 1 To 0 Step -1
                    Dim pRing As IRing = pGeomColl.Geometry(idx)
                    pEliminatePolygon = New Polygon
                    pPointCollection = pEliminatePolygon
                    pTmpPointColl = pRing
                    For iPtIndex = 0 To pTmpPointColl.PointCount - 1
                        pPoint = pTmpPointColl.Point(iPtIndex)
                        pPointCollection.AddPoint(pPoint)
                    Next
                    If CType(pEliminatePolygon, IArea).Area < 0 Then
                        pGeomColl.RemoveGeometries(idx, 1)
                        cntEliminated = cntEliminated + 1
                    End If
                Next
            End If
        Catch ex As Exception
            write2Log("PolygonCleanUpInternal,-9375 " + ex.Message)
            cntEliminated = -1
        End Try
        PolygonCleanUpInternal = cntEliminated

    End Function

    ''' <summary>
    ''' Starts an edit session and an edit operation only for a non-file-system workspace that is
    ''' not already being edited. File-system workspaces and sessions already running are left as
    ''' they are and still count as success. When a feature class is given, its feature dataset, or
    ''' the class itself when it has none, goes to Try2RegisterAsVersioned before editing starts.
    ''' Returns False only when a call throws.
    ''' </summary>
    Public Function StartEditor(ByRef pEditor As ESRI.ArcGIS.Editor.IEditor, ByRef pWorkspace As IWorkspace, Optional pFC As IFeatureClass = Nothing) As Boolean
        Dim pFDS As IFeatureDataset
        Try
            If pWorkspace.Type <> ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then
                If pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateNotEditing Then

                    If Not pFC Is Nothing Then
                        pFDS = pFC.FeatureDataset
                        If pFDS Is Nothing Then
                            Try2RegisterAsVersioned(CType(pFC, IDataset), True)
                        Else
                            Try2RegisterAsVersioned(pFDS, True)
                        End If
                    End If

                    ' StartOperation needs the session opened by StartEditing, so this order
                    ' matters; StopEditor closes both in reverse.
                    pEditor.StartEditing(pWorkspace)
                    pEditor.StartOperation()
                End If
            End If
            StartEditor = True
        Catch ex As Exception
            write2Log("startEditor,-9408 " + ex.Message)
            StartEditor = False
        End Try
    End Function

    ''' <summary>
    ''' Closes the operation under the label sMsg and then the session, saving when bSave is True.
    ''' It acts only on a non-file-system workspace whose editor is editing, mirroring StartEditor,
    ''' and otherwise returns True without doing anything.
    ''' </summary>
    Public Function StopEditor(ByRef pEditor As ESRI.ArcGIS.Editor.IEditor, ByRef pWorkspace As IWorkspace, bSave As Boolean, sMsg As String) As Boolean
        StopEditor = True
        Try
            If pWorkspace.Type <> ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriFileSystemWorkspace Then
                If pEditor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                    pEditor.StopOperation(sMsg)
                    pEditor.StopEditing(bSave)
                End If
            End If
        Catch ex As Exception
            write2Log("stopEditor,-9429 " + ex.Message)
            StopEditor = False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the Editor extension by its ProgID. On Error Resume Next turns any failure into a
    ''' Nothing result, and a Nothing application also gives Nothing.
    ''' </summary>
    Public Function GetEditor(ByRef pApp As ESRI.ArcGIS.Framework.IApplication) As ESRI.ArcGIS.Editor.IEditor
        Dim pUID As UID

        pUID = New UID
        On Error Resume Next
        If Not (pApp Is Nothing) Then
            pUID.Value = "esriEditor.Editor"
            GetEditor = CType(pApp.FindExtensionByCLSID(pUID), ESRI.ArcGIS.Editor.IEditor)
        End If
    End Function

    ''' <summary>
    ''' Opens sPath plus sName as a file geodatabase, creating the folder and the geodatabase when
    ''' it cannot be opened. bExist reports whether it opened without being created. A blank sName
    ''' with bSilent set returns Nothing without trying to create. On error bExist is False and the
    ''' result may be Nothing.
    ''' </summary>
    Public Function Try2OpenOrCreateFileGDB(sPath As String, sName As String, hwnd As Integer, ByRef bExist As Boolean, Optional pConnectionProperties As IPropertySet = Nothing, Optional bSilent As Boolean = True) As ESRI.ArcGIS.Geodatabase.IWorkspace2
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace2 = Nothing
        Dim pWorkspaceName As IWorkspaceName = Nothing
        Dim pName As ESRI.ArcGIS.esriSystem.IName = Nothing
        Dim pWSFactory As IWorkspaceFactory2 = Nothing

        Try
            ' Appends a backslash only when the folder path does not already end with one, so
            ' sName joins as a child of that folder.
            sPath = CStr(IIf(Right(sPath, 1) = "\", sPath, sPath + "\"))
            pWorkspace = Try2OpenFileGDB(sPath + sName, hwnd)
            If pWorkspace Is Nothing Then
                bExist = False
                If Trim(sName) = "" Then
                    If bSilent Then
                        ' The jump still runs the Finally block, which has nothing to release at
                        ' this point.
                        GoTo ExitPoint
                    End If
                End If

                'create the path first
                ApConfigWork.MakeSureDirectoryPathExists(sPath)
                Try
                    ' The interop class is tried first and the ProgID second. If both fail,
                    ' pWSFactory stays Nothing and the Create call below throws into the outer
                    ' Catch.
                    pWSFactory = New FileGDBWorkspaceFactoryClass
                Catch ex As Exception
                    Try
                        pWSFactory = CType(Activator.CreateInstance(Type.GetTypeFromProgID("esriDataSourcesGDB.FileGDBWorkspaceFactory")), IWorkspaceFactory2)
                    Catch ex2 As Exception
                        write2Log("Try2OpenFileGDB,-9300 " + ex.Message)
                    End Try
                End Try

                pWorkspaceName = pWSFactory.Create(sPath, sName, pConnectionProperties, hwnd)
                pName = CType(pWorkspaceName, ESRI.ArcGIS.esriSystem.IName)
                pWorkspace = CType(pName.Open, ESRI.ArcGIS.Geodatabase.IWorkspace2)
            Else
                bExist = True
            End If


        Catch ex As Exception
            write2Log("Try2OpenOrCreateFileGDB,-9486 " + ex.Message)
            bExist = False
        Finally
            ' COM wrappers are released here whether or not creation worked; the opened workspace
            ' is returned to the caller unreleased.
            If Not pWSFactory Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWSFactory)
                pWSFactory = Nothing
            End If
            If Not pWorkspaceName Is Nothing Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pWorkspaceName)
                pWorkspaceName = Nothing
            End If
            If Not pName Is Nothing Then
                System.Runtime.InteropServices.Marshal.FinalReleaseComObject(pName)
                pName = Nothing
            End If
        End Try

ExitPoint:
        Try2OpenOrCreateFileGDB = pWorkspace
    End Function

    ''' <summary>
    ''' Opens a file geodatabase at sFileName and returns Nothing on any failure. Any factory
    ''' created is released in Finally.
    ''' </summary>
    Public Function Try2OpenFileGDB(sFileName As String, hwnd As Integer) As ESRI.ArcGIS.Geodatabase.IWorkspace2
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace2 = Nothing
        Dim pWSFactory As IWorkspaceFactory2 = Nothing

        Try
            Try
                pWSFactory = New FileGDBWorkspaceFactoryClass
            Catch ex As Exception
                Try
                    pWSFactory = CType(Activator.CreateInstance(Type.GetTypeFromProgID("esriDataSourcesGDB.FileGDBWorkspaceFactory")), IWorkspaceFactory2)
                Catch ex2 As Exception
                    write2Log("Try2OpenFileGDB,-9341 " + ex.Message)
                End Try
            End Try

            ' If neither factory could be created, this throws and is logged under -9511, leaving
            ' Nothing as the result.
            pWorkspace = CType(pWSFactory.OpenFromFile(sFileName, hwnd), ESRI.ArcGIS.Geodatabase.IWorkspace2)
        Catch ex As Exception
            write2Log("Try2OpenFileGDB,-9511 " + ex.Message)
        Finally
            If Not pWSFactory Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWSFactory)
                pWSFactory = Nothing
            End If

        End Try

        Try2OpenFileGDB = pWorkspace
    End Function

    Public Function GetFileExtension(sFileName As String, Optional bWithDot As Boolean = True) As String
        GetFileExtension = ApConfigBasic.GetFileExtension(sFileName, bWithDot)
    End Function

    ''' <summary>
    ''' Opens a raster dataset by name from the file geodatabase at sPath, releasing the factory and
    ''' workspace wrappers before returning. Any failure is logged and gives Nothing.
    ''' </summary>
    Public Function OpenFGDBRasterDataset(sPath As String, sRasterDatasetName As String, hwnd As Integer) As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pWorkspaceFactory As IWorkspaceFactory2 = Nothing
        Dim pRasterWorkspaceEx As IRasterWorkspaceEx = Nothing
        Dim pRasterDataset As IRasterDataset = Nothing

        Try
            pWorkspaceFactory = New FileGDBWorkspaceFactoryClass
            pRasterWorkspaceEx = CType(pWorkspaceFactory.OpenFromFile(sPath, hwnd), IRasterWorkspaceEx)
            pRasterDataset = pRasterWorkspaceEx.OpenRasterDataset(sRasterDatasetName)

        Catch ex As Exception
            write2Log("OpenFGDBRasterDataset,-9540 " + ex.Message)
        Finally
            If Not pWorkspaceFactory Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspaceFactory)
                pWorkspaceFactory = Nothing
            End If

            If Not pRasterWorkspaceEx Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterWorkspaceEx)
                pRasterWorkspaceEx = Nothing
            End If

        End Try

        OpenFGDBRasterDataset = pRasterDataset
    End Function

    ''' <summary>
    ''' Picks the workspace factory from the path's extension, compared without case: .gdb opens a
    ''' file geodatabase and .mdb an Access geodatabase. Any other extension returns Nothing without
    ''' logging.
    ''' </summary>
    Public Function OpenRasterWorkspaceEx(sPath As String, hwnd As Integer) As ESRI.ArcGIS.Geodatabase.IRasterWorkspaceEx
        Dim pWorkspaceFactory As IWorkspaceFactory2 = Nothing
        Dim pWorkspaceFactory_Access As IWorkspaceFactory = Nothing
        Dim pRasterWorkspace As IRasterWorkspaceEx = Nothing

        Try
            Dim sLowerPath As String = sPath.ToLower
            If sLowerPath.EndsWith(".gdb") Then
                pWorkspaceFactory = New FileGDBWorkspaceFactoryClass
                pRasterWorkspace = CType(pWorkspaceFactory.OpenFromFile(sPath, hwnd), IRasterWorkspaceEx)
            ElseIf sLowerPath.EndsWith(".mdb") Then
                pWorkspaceFactory_Access = New AccessWorkspaceFactoryClass
                pRasterWorkspace = CType(pWorkspaceFactory_Access.OpenFromFile(sPath, hwnd), IRasterWorkspaceEx)
            End If

        Catch ex As Exception
            write2Log("OpenRasterWorkspaceEx,-9564 " + ex.Message)
        Finally
            If Not pWorkspaceFactory_Access Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspaceFactory_Access)
                pWorkspaceFactory_Access = Nothing
            End If

            If Not pWorkspaceFactory Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pWorkspaceFactory)
                pWorkspaceFactory = Nothing
            End If
        End Try

        OpenRasterWorkspaceEx = pRasterWorkspace
    End Function

    ''' <summary>
    ''' Creates the ApUtilsSup helper held in pUtilsSup; New calls this, so each instance gets one.
    ''' </summary>
    Private Sub Class_Initialize_Renamed()
        'Initialize file name and open mode defaults
        pUtilsSup = New ApUtilsSup
    End Sub
    Public Sub New()
        MyBase.New()
        Class_Initialize_Renamed()
    End Sub
    ''' <summary>
    ''' Releases the pUtilsSup reference.
    ''' </summary>
    Private Sub Class_Terminate_Renamed()
        pUtilsSup = Nothing
    End Sub

    ''' <summary>
    ''' Reports the current VB Err number and description, so it only means something right after an
    ''' error has set Err. The routine name shows which caller failed.
    ''' </summary>
    Public Sub ShowErrorMsg(RoutineName As String)
        MsgBox("From " & RoutineName & ": Err.num=" & (Err.Number) & ", " & Err.Description)
    End Sub

End Class
End Namespace
