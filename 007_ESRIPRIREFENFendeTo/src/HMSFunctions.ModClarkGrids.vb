' Builds the rain-grid cell polygons for the ModClark method inside the rain grid layer's feature
' class. It either lays a square grid of a user-chosen cell size, aligned to an origin point, or
' splits each HRAP cell that meets a subbasin extent into 40 by 40 subcells. Both grid builders
' register the dataset as versioned, open an edit session on its workspace, write one feature per
' cell with CELL_ID, CELL_X, CELL_Y and CELL_Area, close the session, and record the cell size as
' a GridCellProcess parameter. The HRAP path relies on ModClarkGetdBounds for points along each
' HRAP cell's bottom and top edges, and on the MakePolygon and MakePolyline helpers for geometry.
' IntersectFeatureClasses separately overlays two layers into a new feature class in a ModClark
' feature dataset.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB


Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.PRIREFEN.ApUniqueIDMgrExt

Partial Public Class HMSFunctions
    Inherits ApFunctions

    ''' <summary>
    ''' Clears the rain grid feature class and fills it with square cells covering the subbasin
    ''' extent plus a margin, aligned to multiples of the cell size from originPointProj. Returns
    ''' the feature class, or Nothing after closing the edit session with False if any step throws.
    ''' </summary>
    Public Function ModClarkMakeSHGGrid(ByVal originPointProj As IPoint, ByVal subbasinProjExt As IEnvelope, ByVal rainGridApLayer As ApLayer, ByVal app As IApplication) As IFeatureClass

        Dim workspace As IWorkspace = Nothing

        Try

            Dim rainGridFeatLayer As IFeatureLayer = CType(rainGridApLayer.pLayer, IFeatureLayer)
            Dim rainGridFC As IFeatureClass = rainGridFeatLayer.FeatureClass
            Dim rainGridGeoDS As IGeoDataset = CType(rainGridFC, IGeoDataset)

            Dim dataset As IDataset = CType(rainGridFC, IDataset)
            workspace = dataset.Workspace

            Dim utils As ApUtilsGen = ApConfigWork.pApProgMgr.pUtils
            utils.Try2RegisterAsVersioned(dataset, True)

            ' Every edit below happens inside this session. The normal path closes it with True as
            ' the second argument and the exception handler closes it with False.
            ApConfig.startEditor(workspace, Nothing)
            Try
                Dim table As ITable = CType(rainGridFC, ITable)
                ' Deleting with no filter empties the whole class so the new grid replaces any old
                ' one; a failure here is swallowed and generation continues.
                table.DeleteSearchedRows(Nothing)
            Catch ex As Exception

            End Try

            ' The cell size comes from the ModClark form's combo box text; non-numeric text makes
            ' CDbl throw, which lands in the outer handler.
            Dim cellSize As Double = CDbl(HMSModClarkMethodForms.ModClarkMethodForm.cboCellSize.Text)

            Dim cellID As Long = 0

            Dim cellArea As Double = cellSize * cellSize

            Dim StartY As Double = subbasinProjExt.YMin
            Dim StartX As Double = subbasinProjExt.XMin

            Dim BasinEnvWidth As Double = subbasinProjExt.Width
            Dim BasinEnvHeight As Double = subbasinProjExt.Height

            ' Fix truncates toward zero, and the extra minus one starts the grid one cell before
            ' the one holding the extent's corner. Example: origin X 0, XMin 4500 and cell size
            ' 2000 give Fix(2.25) - 1 = 1, so clarkX is 2000; XMin -4500 gives Fix(-2.25) - 1 = -3
            ' and clarkX -6000, still left of the extent.
            Dim minX As Long = Fix((StartX - originPointProj.X) / cellSize) - 1
            Dim minY As Long = Fix((StartY - originPointProj.Y) / cellSize) - 1

            ' Two extra cells pad the count, and the loops below run from 0 to this value
            ' inclusive. A width of 3000 with cell size 2000 gives 3 and so four columns, x 2000
            ' to 10000 in the example above, covering 4500 to 7500.
            Dim XNumCells As Long = Fix(BasinEnvWidth / (cellSize)) + 2
            Dim YNumCells As Long = Fix(BasinEnvHeight / (cellSize)) + 2

            ' This is the lower-left corner of the first cell, an exact multiple of the cell size
            ' away from the origin point.
            Dim clarkX As Double = originPointProj.X + (minX * cellSize)
            Dim clarkY As Double = originPointProj.Y + (minY * cellSize)

            Dim statusBar As IStatusBar = app.StatusBar
            Dim progressBar As IStepProgressor = statusBar.ProgressBar()
            progressBar.Show()
            progressBar.MaxRange = CInt(XNumCells)
            progressBar.MinRange = 0
            progressBar.Message = "Computing rain grid cells.."
            progressBar.StepValue = 1
            progressBar.Position = 0

            ' Field positions are looked up by tag once, before the loops, and reused for every
            ' feature.
            Dim cell_idID As Long = rainGridApLayer.Fields.GetApFieldByTagName("CELL_ID").index
            Dim cell_xID As Long = rainGridApLayer.Fields.GetApFieldByTagName("CELL_X").index
            Dim cell_yID As Long = rainGridApLayer.Fields.GetApFieldByTagName("CELL_Y").index
            Dim cell_areaID As Long = rainGridApLayer.Fields.GetApFieldByTagName("CELL_Area").index

            statusBar.Message(0) = "Computing rain grid cells.."

            Dim spatialReference As ISpatialReference = rainGridGeoDS.SpatialReference

            ' Columns run left to right and rows bottom to top within each column, so CELL_ID
            ' increases fastest along Y.
            For col As Long = 0 To XNumCells
                statusBar.Message(0) = "Generating Column " & CStr(col) & " of " & CStr(XNumCells) & "..."

                Dim xMin As Double = clarkX + (col * cellSize)
                Dim xMax As Double = xMin + cellSize

                ' CELL_X and CELL_Y hold the cell's index counted in cell sizes from the origin
                ' point, which is negative when the cell lies below or left of the origin.
                Dim hrapX As Long = minX + col

                For row As Long = 0 To YNumCells
                    Dim hrapY As Long = minY + row
                    cellID = cellID + 1

                    Dim yMin As Double = clarkY + (row * cellSize)
                    Dim yMax As Double = yMin + cellSize

                    Dim cellGeom As IGeometry = MakePolygon(xMin, yMin, xMax, yMax, spatialReference)

                    ' The shape is stored before the attributes are set, and the feature is stored
                    ' again afterwards to write them.
                    Dim featureFC As IFeature = rainGridFC.CreateFeature()
                    featureFC.Shape = cellGeom
                    featureFC.Store()
                    featureFC.Value(cell_idID) = Val(cellID)
                    featureFC.Value(cell_xID) = Val(hrapX)
                    featureFC.Value(cell_yID) = Val(hrapY)
                    ' Every cell is a full square, so its area is the same constant even where the
                    ' cell reaches past the extent.
                    featureFC.Value(cell_areaID) = cellArea

                    featureFC.Store()
                Next

                progressBar.Step()
                progressBar.Message = "Computing rain grid cells " & CStr(col)
            Next

            ApConfig.stopEditor(workspace, True, "")

            ' The cell size is saved only after a successful run, as text under the
            ' GridCellProcess node.
            ApConfigWork.apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, _
                    "GridCellProcess", "CellSize", CStr(cellSize), "")

            Return rainGridFC
        Catch ex As Exception
            ApConfig.stopEditor(workspace, False, "")
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Adds one quadrilateral subcell per 40th by 40th of every HRAP cell that intersects
    ''' subbasinProjExt, taking the HRAP cells from the HRAP_Alb class of the HMS install workspace.
    ''' Unlike ModClarkMakeSHGGrid, it does not delete existing rows first. Returns the feature
    ''' class, or Nothing if anything throws.
    ''' </summary>
    Public Function ModClarkMakeHRAPGrid(ByVal subbasinProjExt As IEnvelope, ByVal rainGridApLayer As ApLayer, ByVal app As IApplication, ByVal map As IMap) As IFeatureClass
        Dim ApUtilsGen As New ApUtilsGen
        Dim config As New HMSConfig
        Dim iworkspace As IWorkspace = Nothing
        Dim featureCursor As IFeatureCursor = Nothing

        '******************************************************************
        '*                                                                *
        '* Computes HRAP grid for ModClark method Grid-based soil model   *
        '*                                                                *
        '******************************************************************
        Try
            Dim featClassWorkspace As IWorkspace = GetHMSInstallWorkspace(app)
            Dim hrapFC As IFeatureClass = Nothing
            Dim hrapGeoDS As IGeoDataset = Nothing
            ' If the workspace or class cannot be had, hrapFC stays Nothing and the later
            ' FindField calls throw at the latest, so the method returns Nothing.
            If Not featClassWorkspace Is Nothing Then
                Dim featureWS As IFeatureWorkspace = CType(featClassWorkspace, IFeatureWorkspace)
                hrapFC = featureWS.OpenFeatureClass("HRAP_Alb")
                If Not hrapFC Is Nothing Then
                    hrapGeoDS = CType(hrapFC, IGeoDataset)
                End If
            End If

            Dim numRecords As Long = 0

            ' numRecords, passed to the query, is what sizes the progress bar below.
            featureCursor = SpatialQuery(hrapFC, subbasinProjExt, _
                ESRI.ArcGIS.Geodatabase.esriSpatialRelEnum.esriSpatialRelIntersects, _
                numRecords)

            Dim hrapFeature As IFeature = featureCursor.NextFeature

            Dim cell_idID As Long = rainGridApLayer.Fields.GetApFieldByTagName("CELL_ID").index
            Dim cell_xID As Long = rainGridApLayer.Fields.GetApFieldByTagName("CELL_X").index
            Dim cell_yID As Long = rainGridApLayer.Fields.GetApFieldByTagName("CELL_Y").index
            Dim cell_areaID As Long = rainGridApLayer.Fields.GetApFieldByTagName("CELL_Area").index

            Dim hrap_xID As Long = hrapFC.FindField("HRAP_X")
            Dim hrap_yID As Long = hrapFC.FindField("HRAP_Y")

            'Initialize for 40x40 densification
            Dim ModClarkDensifyFactor As Integer = 40
            ' Each subcell spans 1/40 = 0.025 of an HRAP cell side; this is the fraction step up
            ' each vertical side of a strip.
            Dim increment As Double = CDbl(1 / ModClarkDensifyFactor)
            Dim FCCellID As Long = 0

            Dim hmsRainGridFeatLayer As IFeatureLayer = CType(rainGridApLayer.pLayer, IFeatureLayer)
            Dim rainGridFC As IFeatureClass = hmsRainGridFeatLayer.FeatureClass
            Dim rainGridGeoDS As IGeoDataset = CType(rainGridFC, IGeoDataset)

            Dim idataset As IDataset = CType(rainGridFC, IDataset)
            iworkspace = idataset.Workspace

            ApUtilsGen.Try2RegisterAsVersioned(idataset, True)

            ApConfig.startEditor(iworkspace, Nothing)

            Dim statusBar As IStatusBar = app.StatusBar
            Dim progressBar As IStepProgressor = statusBar.ProgressBar()
            progressBar.Show()
            progressBar.MaxRange = CInt(numRecords)
            progressBar.MinRange = 0
            progressBar.Message = "Computing rain grid cells.."
            progressBar.StepValue = 1
            progressBar.Position = 0
            statusBar.Message(0) = "Computing rain grid cells.."

            ' Set up local variables

            Dim i As Long
            Dim hrap_x As Long
            Dim hrap_y As Long
            ' On each HRAP cell, resultHash is replaced by the hash from ModClarkGetdBounds, whose
            ' two entries hold 41 points each, keyed "0" to "40".
            Dim resultHash As New System.Collections.Hashtable
            Dim topHash As New System.Collections.Hashtable    ' Hash of points along top of grid
            Dim bottomHash As New System.Collections.Hashtable ' Hash of points along bottom of grid
            Dim clone As IClone

            statusBar.Message(0) = "Densifying raingrid cells"

            ' There is one pass per intersecting HRAP cell. FCCellID keeps counting across cells,
            ' so each cell adds 1600 IDs and the third cell's first subcell gets 3201.
            Do While Not hrapFeature Is Nothing

                i = i + 1
                hrap_x = CLng(hrapFeature.Value(hrap_xID))
                hrap_y = CLng(hrapFeature.Value(hrap_yID))

                ' If ModClarkGetdBounds fails it returns Nothing, and indexing that here throws
                ' into the outer handler, which closes the edit session with False.
                resultHash = ModClarkGetdBounds(hrapFeature.ShapeCopy, ModClarkDensifyFactor, map)
                bottomHash = CType(resultHash(HMSConfig.C_BOTTOMPOINTS), Hashtable)
                topHash = CType(resultHash(HMSConfig.C_TOPPOINTS), Hashtable)

                ' Point 0 of each chord is the cell's left end: lower-left on the bottom edge,
                ' upper-left on the top edge.
                Dim bottomPoint1 As IPoint = CType(bottomHash("0"), IPoint)
                Dim topPoint1 As IPoint = CType(topHash("0"), IPoint)

                ' ihrap_x walks the 40 strips left to right; strip k lies between chord points k-1
                ' and k.
                For ihrap_x As Long = 1 To ModClarkDensifyFactor
                    statusBar.Message(0) = CStr(FCCellID) & " polygons added."

                    Dim bottomPoint2 As IPoint = CType(bottomHash(CStr(ihrap_x)), IPoint)

                    Dim topPoint2 As IPoint = CType(topHash(CStr(ihrap_x)), IPoint)

                    ' bottomLine runs up the strip's left side, from the bottom chord to the top
                    ' chord; topLine runs up its right side.
                    Dim bottomLine As IPolyline = CType(MakePolyline(bottomPoint1, _
                        topPoint1), IPolyline)

                    Dim topLine As IPolyline = CType(MakePolyline(bottomPoint2, _
                        topPoint2), IPolyline)

                    ' bottomCell and topCell are the current subcell's lower-left and lower-right
                    ' corners. They start on the bottom chord and move up after each subcell;
                    ' cloning keeps them separate objects from the hash points.
                    clone = CType(bottomPoint1, IClone)
                    Dim bottomCell As IPoint = CType(clone.Clone(), IPoint)

                    clone = CType(bottomPoint2, IClone)
                    Dim topCell As IPoint = CType(clone.Clone(), IPoint)

                    ' ihrap_y walks the subcells of the strip from bottom to top.
                    For ihrap_y As Long = 1 To ModClarkDensifyFactor

                        FCCellID = FCCellID + 1

                        Dim footval As Double = ihrap_y * increment
                        Dim leftPoint As IPoint
                        Dim rightPoint As IPoint
                        ' The last row takes the top chord points themselves instead of
                        ' interpolating at 40/40, so the strip's top corners match the HRAP cell's
                        ' top edge exactly.
                        If ihrap_y = ModClarkDensifyFactor Then
                            leftPoint = topPoint1
                            rightPoint = topPoint2
                        Else
                            Dim bottomEdge As ICurve = CType(bottomLine, ICurve)
                            Dim topEdge As ICurve = CType(topLine, ICurve)

                            leftPoint = New PointClass()
                            ' With the ratio flag True, footval is a fraction of the side's
                            ' length: ihrap_y 10 gives 0.25, a quarter of the way up.
                            bottomEdge.QueryPoint(esriSegmentExtension.esriNoExtension, _
                                footval, True, leftPoint)

                            rightPoint = New PointClass()
                            topEdge.QueryPoint(esriSegmentExtension.esriNoExtension, _
                                footval, True, rightPoint)
                        End If


                        ' Corners go lower-left, upper-left, upper-right, lower-right, the same
                        ' clockwise order MakePolygon uses for rectangles.
                        Dim temp As IGeometry = MakePolygon(bottomCell, leftPoint, _
                            rightPoint, topCell)


                        Dim featureFC As IFeature = CType(rainGridFC.CreateFeature(), IFeature)
                        featureFC.Shape = temp
                        featureFC.Store()

                        ' The area is read from the stored shape because subcells are
                        ' quadrilaterals of unequal size, not squares of a fixed size.
                        Dim tempArea As IArea = CType(featureFC.ShapeCopy, IArea)

                        featureFC.Value(cell_idID) = Val(FCCellID)
                        ' Subcells are indexed on a grid 40 times finer than HRAP's: HRAP_X 10 gives
                        ' CELL_X 400 to 439 and HRAP_X 11 starts at 440. The same rule applies to CELL_Y.
                        featureFC.Value(cell_xID) = Val(hrap_x * ModClarkDensifyFactor + ihrap_x - 1)
                        featureFC.Value(cell_yID) = Val(hrap_y * ModClarkDensifyFactor + ihrap_y - 1)
                        featureFC.Value(cell_areaID) = tempArea.Area
                        featureFC.Store()

                        ' This subcell's upper corners become the next subcell's lower corners, so
                        ' neighbouring subcells share edges without gaps.
                        clone = CType(leftPoint, IClone)
                        bottomCell = CType(clone.Clone(), IPoint)
                        clone = CType(rightPoint, IClone)
                        topCell = CType(clone.Clone(), IPoint)
                    Next ihrap_y

                    ' The strip's right-hand points become the next strip's left-hand points.
                    clone = CType(bottomPoint2, IClone)
                    bottomPoint1 = CType(clone.Clone(), IPoint)
                    clone = CType(topPoint2, IClone)
                    topPoint1 = CType(clone.Clone(), IPoint)

                Next ihrap_x

                progressBar.Step()
                progressBar.Message = "Densifying cell " & CStr(i) & " of " & CStr(numRecords) & "..."

                resultHash = Nothing

                hrapFeature = featureCursor.NextFeature

            Loop

            ' The session is closed with True only after every HRAP cell has been processed; an
            ' exception anywhere leads to the handler's close with False instead.
            ApConfig.stopEditor(iworkspace, True, "")

            ' The cell size saved is a subcell's, the unit of CELL_X and CELL_Y.
            ApConfigWork.apProgMgr.SetFunctionParam(HMSConfig.HMSConfigNodeName, _
            "GridCellProcess", "CellSize", CStr(4762.5 / ModClarkDensifyFactor), "")

            ' The CellSize text saved just above is "119.0625", which is 4762.5 divided by 40.
            Return rainGridFC
        Catch ex As Exception
            ApConfig.stopEditor(iworkspace, False, "")
            Return Nothing
        Finally
            ' The cursor is released in every outcome once it has been obtained, including after
            ' an exception.
            If Not featureCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(featureCursor)
            End If
        End Try

    End Function

    ''' <summary>
    ''' Splits the bottom edge (v1 to v4) and the top edge (v2 to v3) of a four-corner cell into
    ''' equal parts. The bottom points go under HMSConfig.C_BOTTOMPOINTS and the top points under
    ''' C_TOPPOINTS. Each inner hash has string keys "0" to "40": the end keys are the corner
    ''' vertices themselves, and keys 1 to 39 lie at i / densifyFactor along the edge. Returns
    ''' Nothing if any step throws, such as when the geometry has fewer than four points.
    ''' </summary>
    Public Function ModClarkGetdBounds(ByVal hrapGeom As IGeometry, _
                                        ByVal densifyFactor As Double, _
                                        ByVal map As IMap) As Hashtable
        '*****************************************************************
        '*                                                               *
        '* Given a Stereographic HRAP Grid cell, this function divides   *
        '* the cell into bins determined by the densifyFactor variable   *
        '* and returns the points where each of the bins meets the       *
        '* bottom and top chords of the cell.                            *
        '*****************************************************************
        Dim bottomChord As IPolyline 'For the segments on each end of the hrap cell
        Dim topChord As IPolyline
        Dim curve As ICurve
        Dim i As Integer
        Dim v1 As IPoint
        Dim v2 As IPoint
        Dim v3 As IPoint
        Dim v4 As IPoint

        Dim resultHash As New System.Collections.Hashtable
        Dim bottomPoints As New Hashtable
        Dim topPoints As New Hashtable
        Dim config As New HMSConfig
        Dim ApUtils As New ApUtilsGen

        Try
            'Determine the coords of each hrap cell.  First, assume that the
            ' sides are in the direction of
            ' the HRAP N/S axis (0 degrees). Thus, the hrapGeom coord in the lower
            ' left is local 'v1', and the rest are assumed to follow clockwise.
            Dim hrapPts As IPointCollection = CType(hrapGeom, IPointCollection)
            v1 = hrapPts.Point(0)
            v2 = hrapPts.Point(1)
            v3 = hrapPts.Point(2)
            v4 = hrapPts.Point(3)
            'Set up the bins along the bottom and top chords.
            bottomChord = CType(MakePolyline(v1, v4), IPolyline)
            topChord = CType(MakePolyline(v2, v3), IPolyline)
            curve = bottomChord
            bottomPoints.Add("0", v1)
            ' The bounds are fixed at 1 to 39 whatever densifyFactor is; with the caller's 40, i =
            ' 20 lands at 0.5, the chord's midpoint.
            For i = 1 To 39
                Dim bottomPoint = New PointClass()
                curve.QueryPoint(esriSegmentExtension.esriNoExtension, _
                    CDbl(i / densifyFactor), True, bottomPoint)
                bottomPoints.Add(CStr(i), bottomPoint)
            Next

            ' Corner vertices fill the end keys rather than interpolated points, so the first and
            ' last strips end exactly on the cell's corners.
            bottomPoints.Add("40", v4)
            curve = topChord
            topPoints.Add("0", v2)
            For i = 1 To 39
                Dim topPoint = New PointClass()
                curve.QueryPoint(esriSegmentExtension.esriNoExtension, _
                    CDbl(i / densifyFactor), True, topPoint)
                topPoints.Add(CStr(i), topPoint)
            Next
            topPoints.Add("40", v3)
            resultHash.Add(HMSConfig.C_BOTTOMPOINTS, bottomPoints)
            resultHash.Add(HMSConfig.C_TOPPOINTS, topPoints)
            Return resultHash
        Catch ex As Exception
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' Intersects two feature layers with the BasicGeoprocessor and writes the result as a new
    ''' feature class named sIntersectName inside a feature dataset called ModClark in the given
    ''' workspace. The output takes its feature type, shape type and shape field name from the input
    ''' layer's class. Returns the new class, or Nothing if either layer cannot be viewed as a table
    ''' or if anything throws.
    ''' </summary>
    Public Function IntersectFeatureClasses(ByVal pInputFeatLayer As IFeatureLayer, _
                                ByVal pOverlayLayer As IFeatureLayer, _
                                ByVal workspace As IWorkspace, _
                                ByVal sIntersectName As String, _
                                ByVal tol As Double) As IFeatureClass
        Try
            Dim pInputTab As ITable = CType(pInputFeatLayer, ITable)
            Dim pInputFeatClass As IFeatureClass = pInputFeatLayer.FeatureClass
            Dim pOverlayTab As ITable = CType(pOverlayLayer, ITable)


            ' Exit Function leaves the return value at its default, Nothing, after the message
            ' box.
            If pInputTab Is Nothing Then
                MsgBox("Table QI failed")
                Exit Function
            End If


            If pOverlayTab Is Nothing Then
                MsgBox("Table QI failed")
                Exit Function
            End If

            ' Use the BasicGeoprocessor to intersect the two layers
            Dim pDataset As IDataset = CType(workspace, IDataset)
            Dim pWorkspaceName As IWorkspaceName = CType(pDataset.FullName, IWorkspaceName)
            ' A fresh workspace name is built from the workspace's factory ProgID and path, and
            ' both the dataset and the output class names point at it.
            Dim pGPWorkspaceName As IWorkspaceName = New WorkspaceNameClass()

            pGPWorkspaceName.WorkspaceFactoryProgID = pWorkspaceName.WorkspaceFactoryProgID
            pGPWorkspaceName.PathName = pWorkspaceName.PathName
            Dim pFCName As IFeatureClassName = New FeatureClassNameClass()
            Dim pFDName As IDatasetName = New FeatureDatasetNameClass()
            pFDName.WorkspaceName = pGPWorkspaceName
            pFDName.Name = "ModClark"
            With pFCName
                .FeatureType = pInputFeatClass.FeatureType
                .ShapeFieldName = pInputFeatClass.ShapeFieldName
                .ShapeType = pInputFeatClass.ShapeType
                .FeatureDatasetName = pFDName
            End With
            Dim pOutputDSName As IDatasetName = CType(pFCName, IDatasetName)
            pOutputDSName.Name = sIntersectName
            pOutputDSName.WorkspaceName = pGPWorkspaceName

            ' Both False arguments mean all features of each layer take part, not only the
            ' selected ones.
            Dim pBasicGP As IBasicGeoprocessor = New BasicGeoprocessorClass()
            Dim pOutputFC As IFeatureClass = pBasicGP.Intersect(pInputTab, False, pOverlayTab, _
                                                                False, tol, pFCName)


            Return pOutputFC
        Catch ex As Exception
            Return Nothing
        End Try


    End Function
    ''' <summary>
    ''' Builds a closed rectangle from its bounds, with vertices lower-left, upper-left,
    ''' upper-right, lower-right and the first point repeated to close the ring. The spatial
    ''' reference is set only when one is passed.
    ''' </summary>
    Public Function MakePolygon(ByVal xMin As Double, ByVal yMin As Double, _
                                ByVal xMax As Double, ByVal yMax As Double, _
                                Optional ByVal pSpRef As ISpatialReference = Nothing) As IGeometry


        Dim polygon As IPolygon = New Polygon()
        If Not pSpRef Is Nothing Then
            polygon.SpatialReference = pSpRef
        End If

        Dim pointColl As IPointCollection = CType(polygon, IPointCollection)

        Dim point1 As IPoint = New PointClass()
        Dim point2 As IPoint = New PointClass()
        Dim point3 As IPoint = New PointClass()
        Dim point4 As IPoint = New PointClass()

        point1.PutCoords(xMin, yMin)
        point2.PutCoords(xMin, yMax)
        point3.PutCoords(xMax, yMax)
        point4.PutCoords(xMax, yMin)

        pointColl.AddPoint(point1)
        pointColl.AddPoint(point2)
        pointColl.AddPoint(point3)
        pointColl.AddPoint(point4)
        pointColl.AddPoint(point1)

        ' The point collection is the polygon itself seen through another interface, so it is
        ' returned as the geometry.
        Return pointColl
    End Function
    ''' <summary>
    ''' Builds a closed four-corner polygon from the points in the given order, repeating p1 at the
    ''' end; no spatial reference is set here.
    ''' </summary>
    Public Function MakePolygon(ByVal p1 As IPoint, ByVal p2 As IPoint, _
                                ByVal p3 As IPoint, ByVal p4 As IPoint) As IGeometry


        Dim pointColl As IPointCollection = New Polygon()

        pointColl.AddPoint(p1)
        pointColl.AddPoint(p2)
        pointColl.AddPoint(p3)
        pointColl.AddPoint(p4)
        pointColl.AddPoint(p1)

        Return pointColl
    End Function
    ''' <summary>
    ''' Builds a two-point line from coordinates; no spatial reference is set here.
    ''' </summary>
    Public Function MakePolyline(ByVal x1 As Double, ByVal y1 As Double, _
                                ByVal x2 As Double, ByVal y2 As Double) As IGeometry

        Dim pointColl As IPointCollection = New Polyline()
        Dim p1 As IPoint = New PointClass()
        Dim p2 As IPoint = New PointClass()

        p1.PutCoords(x1, y1)
        p2.PutCoords(x2, y2)

        pointColl.AddPoint(p1)
        pointColl.AddPoint(p2)

        Return pointColl
    End Function

    ''' <summary>
    ''' Builds a two-point line from p1 to p2. Its direction matters to callers that query points by
    ''' fraction along it, where 0 is p1.
    ''' </summary>
    Public Function MakePolyline(ByVal p1 As IPoint, ByVal p2 As IPoint) As IGeometry

        Dim pointColl As IPointCollection = New Polyline()

        pointColl.AddPoint(p1)
        pointColl.AddPoint(p2)

        Return pointColl
    End Function
End Class
