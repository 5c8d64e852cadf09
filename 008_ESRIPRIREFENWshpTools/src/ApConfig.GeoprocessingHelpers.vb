' Shared geoprocessing helpers on ApConfig that open layers and tables from a data path when no
' map is available, do small geometry and raster calculations, look up fields and rows, and route
' messages. FindpLayer4ApLayerWithoutMap uses the shared pApProgMgr.pUtils to open workspaces and
' datasets, then stores the result back on the ApLayer passed in. ShowErrMsgGP and ShowMsgGP send
' text to a geoprocessing message list when one is given, otherwise to the program manager's
' status, and hand it to Write2Log. Most helpers catch their own exceptions and return Nothing, 0,
' False or -1 instead of throwing.
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Partial Public Class ApConfig
    Inherits ApConfigWork

#Region "Namespace function"

    ''' <summary>
    ''' Returns 0 on success, 1 when pApLayer is Nothing, and Err.Number when an exception is
    ''' caught; in that last case sErrorMsg is filled. Success does not mean anything was found:
    ''' with an empty sDataPath, or a name that does not open, it still returns 0 and leaves both
    ''' references empty.
    ''' </summary>
    Public Overloads Shared Function FindpLayer4ApLayerWithoutMap(ByVal pApLayer As ApLayer, ByRef sErrorMsg As String, Optional ByVal sDataPath As String = "") As Integer
        Try
            Dim pDS As IDataset
            Dim pFtCls As IFeatureClass
            Dim pFtLyr As IFeatureLayer
            Dim pLayer As ILayer = Nothing
            Dim pRasDS As IRasterDataset
            Dim pRasLyr As IRasterLayer
            Dim pTable As ITable = Nothing
            Dim pWKSp As IWorkspace = Nothing

            Dim pApUtils As ApUtilsGen
            ' The helper object shared through pApProgMgr does all the opening of workspaces,
            ' datasets, tables and feature classes below.
            pApUtils = pApProgMgr.pUtils

            If pApLayer Is Nothing Then
                Return 1
            End If

            ' Only the reference that matches the layer type is cleared. The reopen block below
            ' runs only when the other reference is already Nothing, so an ApLayer that holds both
            ' keeps its old values untouched.
            If pApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                pApLayer.pTable = Nothing
            Else
                pApLayer.pLayer = Nothing
            End If
            If pApLayer.pTable Is Nothing And pApLayer.pLayer Is Nothing Then
                pApLayer.pWorkSpace = Nothing
                ' With an empty sDataPath no workspace is opened, so pWKSp stays Nothing and the
                ' block ends by setting pLayer to Nothing.
                If sDataPath <> "" Then
                    If pApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Or pApLayer.LayerType = ApLayer.ApLayerType.RasterCatalogLayer Then
                        pWKSp = pApUtils.OpenRasterWorkspace(sDataPath)
                    Else
                        pWKSp = pApUtils.OpenFeatureWorkspace(sDataPath)
                    End If
                End If

                If pWKSp IsNot Nothing Then
                    If pApLayer.LayerType = ApLayer.ApLayerType.RasterLayer Or pApLayer.LayerType = ApLayer.ApLayerType.RasterCatalogLayer Then

                        ' The raster is opened by name and path, not through pWKSp; the workspace
                        ' only has to open for this branch to run.
                        pRasDS = pApUtils.OpenRasterDataset(pApLayer.Name, sDataPath, Nothing)
                        If pRasDS IsNot Nothing Then
                            pDS = pRasDS
                            Dim guid As System.Guid
                            guid = New System.Guid("D02371C9-35F7-11D2-B1F2-00C04F8EDEFF")
                            ' The object created from this class id is used as an IRasterLayer and
                            ' filled from the dataset. It is named after the dataset, not the
                            ' ApLayer.
                            pRasLyr = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
                            pRasLyr.CreateFromDataset(pRasDS)
                            pRasLyr.Name = pDS.Name
                            pLayer = pRasLyr
                        End If
                    Else
                        If pApLayer.LayerType = ApLayer.ApLayerType.TableLayer Then
                            ' The table is looked up by Name first and by AliasName second, so an
                            ' ApLayer that stores only the alias still resolves.
                            pTable = pApUtils.OpenTable(pWKSp, pApLayer.Name, sDataPath)
                            If pTable Is Nothing Then
                                pTable = pApUtils.OpenTable(pWKSp, pApLayer.AliasName, sDataPath)
                            End If
                            If pTable IsNot Nothing Then
                                pDS = pTable
                            End If
                        Else
                            pFtCls = pApUtils.OpenFeatureClass(pWKSp, pApLayer.Name)
                            If pFtCls IsNot Nothing Then
                                Dim guid As System.Guid
                                guid = New System.Guid("E663A651-8AAD-11D0-BEC7-00805F7C4268")
                                ' The object created from this class id is used as an
                                ' IFeatureLayer. Its name is the feature class alias, which can
                                ' differ from pApLayer.Name.
                                pFtLyr = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
                                pFtLyr.FeatureClass = pFtCls
                                pFtLyr.Name = pFtCls.AliasName
                                pLayer = pFtLyr
                            End If
                        End If

                    End If
                End If

                ' A table that was found goes to pTable. In every other case pLayer is written, so
                ' it becomes Nothing when nothing opened, even for a table layer.
                If pTable IsNot Nothing Then
                    pApLayer.pTable = pTable
                Else
                    pApLayer.pLayer = pLayer
                End If
            End If
            Return 0
        Catch ex As Exception
            sErrorMsg = "FindpLayer4ApLayerWithoutMap: " & Err.Number & "," & Err.Description
            Return Err.Number
        End Try
    End Function

    ''' <summary>
    ''' Get index of the point in a IPointCollection object for a given point
    ''' </summary>
    ''' <param name="pPointCol">input IPointCollection object</param>
    ''' <param name="pPoint">input point</param>
    ''' <returns>return a index starting from 0, -1: can not find the point in the collection </returns>
    ''' <remarks></remarks>
    Public Overloads Shared Function GetPointIndex(ByVal pPointCol As ESRI.ArcGIS.Geometry.IPointCollection, _
                                                   ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, _
                                                   Optional ByVal bSearchFromStart As Boolean = True) As Integer
        Dim iReIdx As Integer = -1
        ' One less than the point count, so an empty collection gives -1 and neither loop
        ' direction runs. The method then returns -1.
        Dim iPtsCnt As Integer = pPointCol.PointCount - 1
        Dim iStart As Integer
        Dim iEnd As Integer
        Dim iIncrement As Integer
        Try
            ' Searching from the end finds the last copy of a repeated point. For example, with
            ' (0,0),(5,5),(0,0), a search from the start returns 0 and a search from the end
            ' returns 2.
            If bSearchFromStart Then   'difference search for double ptn line
                iStart = 0
                iEnd = iPtsCnt
                iIncrement = 1
            Else
                iStart = iPtsCnt
                iEnd = 0
                iIncrement = -1
            End If

            'changed iIdx As System.Int64 to Int, end value to int, step added.
            Dim pPoint2 As IPoint
            Dim str2AsString As String
            ' Points are compared by their formatted "X,Y" text, so only X and Y count (Z and M
            ' are ignored). The match is exact to the digits the conversion prints, and both sides
            ' use the same conversion.
            Dim str1AsString As String = pPoint.X & "," & pPoint.Y
            For iIdx As Integer = iStart To iEnd Step iIncrement
                pPoint2 = pPointCol.Point(iIdx)
                str2AsString = pPoint2.X & "," & pPoint2.Y
                If str1AsString = str2AsString Then
                    iReIdx = iIdx
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try
        Return iReIdx
    End Function

    ''' <summary>
    ''' Reads the raster from the layer and delegates. If the layer or its raster fails, the catch
    ''' leaves the return value at its default of 0.
    ''' </summary>
    Public Overloads Shared Function GetCellSize(ByVal pRasterLayer As IRasterLayer, _
                                                 Optional ByRef pSpRef As ISpatialReference = Nothing, _
                                                 Optional ByRef pExt As IEnvelope = Nothing, _
                                                 Optional ByRef w As Double = 0, _
                                                 Optional ByRef h As Double = 0) As Double
        Try
            Return GetCellSize(pRasterLayer.Raster, pSpRef, pExt, w, h)
        Catch ex As Exception

        End Try
    End Function
    ''' <summary>
    ''' Returns only the X component of the mean cell size; GetMeanCellSize averages X and Y
    ''' instead. The ByRef outputs receive the spatial reference, the extent, and the width and
    ''' height in cells. On failure the result is 0, and any outputs already assigned keep their
    ''' values.
    ''' </summary>
    Public Overloads Shared Function GetCellSize(ByVal pRaster As IRaster, _
                                                 Optional ByRef pSpRef As ISpatialReference = Nothing, _
                                                 Optional ByRef pExt As IEnvelope = Nothing, _
                                                 Optional ByRef w As Double = 0, _
                                                 Optional ByRef h As Double = 0) As Double
        Try
            Dim pRasterProp As IRasterProps
            pRasterProp = pRaster
            GetCellSize = pRasterProp.MeanCellSize.X
            pSpRef = pRasterProp.SpatialReference
            pExt = pRasterProp.Extent
            w = pRasterProp.Width
            h = pRasterProp.Height
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' The error is logged in Finally, so it reaches Write2Log even when adding it to the message
    ''' list or the status throws.
    ''' </summary>
    Public Overloads Shared Sub ShowErrMsgGP(ByRef message As ESRI.ArcGIS.Geodatabase.IGPMessages, ByVal sErrMsg As String, _
                                             ByVal errNumber As Integer, Optional ByRef pLogger As ApHydro.ApLogger = Nothing)
        Try
            If Not message Is Nothing Then
                message.AddError(errNumber, sErrMsg)
            Else
                pApProgMgr.SetMsg(sErrMsg)
                ' Lets the form repaint so the status text shows while a long operation keeps the
                ' UI thread busy.
                Application.DoEvents()
            End If
        Catch ex As Exception
        Finally
            Write2Log(sErrMsg, False, -1L, True, "", pLogger)
        End Try
    End Sub

    Public Overloads Shared Sub ShowMsgGP(ByRef message As ESRI.ArcGIS.Geodatabase.IGPMessages, _
                                          ByVal sMsg As String, _
                                          Optional ByVal bWarning As Boolean = False, _
                                          Optional ByVal bWrite2Log As Boolean = True, _
                                          Optional ByRef pLogger As ApHydro.ApLogger = Nothing, _
                                          Optional ByVal debugLevel As Integer = 3)
        Try
            If Not message Is Nothing Then
                ' Warnings are added at any debugLevel; plain messages are added only when
                ' debugLevel is above 0. The status path below trims the text and ignores both
                ' settings.
                If bWarning = True Then
                    message.AddWarning(sMsg)
                Else
                    If debugLevel > 0 Then
                        message.AddMessage(sMsg)
                    End If
                End If
            Else
                pApProgMgr.SetMsg(Trim(sMsg))
                Application.DoEvents()
            End If

            If bWrite2Log Then
                Write2Log(sMsg, False, -1L, True, "", pLogger)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Function IsValidFileName(ByVal FileName As String) As Boolean
        ' True when no character is invalid for a file name. Path separators are among the invalid
        ' characters, so a full path returns False, and a Nothing argument throws.
        Return FileName.IndexOfAny(IO.Path.GetInvalidFileNameChars) < 0
    End Function

    ''' <summary>
    ''' Returns a string formed of the full path to the parent
    ''' of the specified path.
    ''' </summary>
    ''' <param name="path">The path for which to retrieve the
    ''' parent.</param>
    ''' <returns>The parent of path.</returns>
    Public Shared Function GetParentPath(ByVal path As String) As String
        Dim sParentPath As String

        sParentPath = ""

        Try
            ' For example, "C:\gis\data" gives "C:\gis". A root such as "C:\" has no parent, so
            ' GetParent returns Nothing and the result stays "".
            Dim sdi As System.IO.DirectoryInfo = System.IO.Directory.GetParent(path)
            If sdi IsNot Nothing Then sParentPath = sdi.FullName
        Catch ex As ArgumentNullException
            sParentPath = ""
        Catch ex As ArgumentException
            sParentPath = ""
        End Try

        Return sParentPath

    End Function
    Public Shared Function HasWriteAccess(ByVal sPath As String) As Boolean
        Return ESRI.PRIREFEN.ApFramework.ApConfigBasic.HasWriteAccess(sPath)
    End Function
    ''' <summary>
    ''' Builds the envelope of the listed ObjectIDs, or of every feature when intIDs is Nothing or
    ''' empty. With no readable features it returns a new, empty envelope.
    ''' </summary>
    Public Overloads Shared Function GetBoundingRect(ByVal pFC As IFeatureClass, _
                                                     ByVal intIDs() As Integer) As IEnvelope
        Dim itr As Integer
        Dim cnt As Integer
        Dim pFtCursor As IFeatureCursor = Nothing
        Dim pEnvelope As IEnvelope
        Dim pRtnEnv As IEnvelope
        Dim pFtr As IFeature
        Dim pGeo As IGeometry
        Dim pPoint As IPoint

        Dim dX As Double
        Dim dXMin As Double = Double.MaxValue
        Dim dXMax As Double = Double.MinValue
        Dim dY As Double
        Dim dYMin As Double = Double.MaxValue
        Dim dYMax As Double = Double.MinValue
        Dim guid As System.Guid
        guid = New System.Guid("30707212-52D5-11D0-A8F2-00608C85EDE5")
        pEnvelope = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
        guid = New System.Guid("30707212-52D5-11D0-A8F2-00608C85EDE5")
        pRtnEnv = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
        pFtCursor = Nothing
        itr = 0
        Try
            If Not (intIDs Is Nothing) AndAlso intIDs.Length > 0 Then
                cnt = intIDs.Length
                pFtCursor = pFC.GetFeatures(intIDs, False)
            Else
                cnt = pFC.FeatureCount(Nothing)
                pFtCursor = pFC.Search(Nothing, False)
            End If

            pFtr = pFtCursor.NextFeature
            ' A feature whose shape fails to read is skipped by the inner catch, and the scan goes
            ' on.
            While Not pFtr Is Nothing
                Try
                    pGeo = pFtr.Shape
                    ' Point shapes are merged by their X and Y. Every other shape is merged
                    ' through its own envelope. For example, points (1,2) and (4,-1) give XMin 1,
                    ' XMax 4, YMin -1 and YMax 2.
                    If TypeOf pGeo Is IPoint Then
                        pPoint = pFtr.Shape
                        ' The first feature sets all four bounds directly; later features only
                        ' widen them.
                        If itr = 0 Then
                            dXMin = pPoint.X
                            dXMax = pPoint.X
                            dYMin = pPoint.Y
                            dYMax = pPoint.Y
                            itr = itr + 1
                        Else
                            dX = pPoint.X
                            dY = pPoint.Y
                            If dX < dXMin Then
                                dXMin = dX
                            End If
                            If dX > dXMax Then
                                dXMax = dX
                            End If
                            If dY < dYMin Then
                                dYMin = dY
                            End If
                            If dY > dYMax Then
                                dYMax = dY
                            End If
                            itr = itr + 1
                        End If
                    Else
                        If itr = 0 Then
                            pEnvelope = pGeo.Envelope
                            dXMin = pEnvelope.XMin
                            dXMax = pEnvelope.XMax
                            dYMin = pEnvelope.YMin
                            dYMax = pEnvelope.YMax
                            itr = itr + 1
                        Else
                            pEnvelope = pGeo.Envelope
                            dXMin = If(pEnvelope.XMin < dXMin, pEnvelope.XMin, dXMin)
                            dXMax = If(pEnvelope.XMax > dXMax, pEnvelope.XMax, dXMax)
                            dYMin = If(pEnvelope.YMin < dYMin, pEnvelope.YMin, dYMin)
                            dYMax = If(pEnvelope.YMax > dYMax, pEnvelope.YMax, dYMax)
                            itr = itr + 1
                        End If
                    End If
                Catch ex As Exception

                End Try
                pFtr = pFtCursor.NextFeature
            End While

            guid = New System.Guid("30707212-52D5-11D0-A8F2-00608C85EDE5")
            pEnvelope = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
            ' XMin is still Double.MaxValue only when no feature was merged, and then the new
            ' envelope is returned without setting any bounds.
            If dXMin < Double.MaxValue Then
                pEnvelope.XMin = dXMin
                pEnvelope.XMax = dXMax
                pEnvelope.YMin = dYMin
                pEnvelope.YMax = dYMax
            End If
        Catch ex As Exception
        Finally
            If Not pFtCursor Is Nothing Then
                ' Releases the cursor's COM object as soon as the scan ends, rather than waiting
                ' for garbage collection.
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFtCursor)
                pFtCursor = Nothing
            End If
        End Try
        Return pEnvelope
    End Function
    ''' <summary>
    ''' Builds a closed ring through lower-left, upper-left, upper-right, lower-right and back to
    ''' lower-left. For example, (0,0,10,5) gives (0,0),(0,5),(10,5),(10,0),(0,0). Returns Nothing
    ''' if any step fails.
    ''' </summary>
    Public Overloads Shared Function Rect2Polygon(ByVal dXLL As Double, ByVal dYLL As Double, _
                                                   ByVal dXUR As Double, ByVal dYUR As Double) As IPolygon
        Dim pPoint As IPoint
        Dim pPointColl As IPointCollection
        Dim pPy As IPolygon

        Try
            Dim guid As System.Guid
            guid = New System.Guid("00A5CB42-52DA-11D0-A8F2-00608C85EDE5")
            pPy = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
            pPointColl = pPy
            guid = New System.Guid("00A5CB41-52DA-11D0-A8F2-00608C85EDE5")
            ' Each vertex is a new point object, because the point collection may keep the
            ' instance it is given rather than copy it.
            pPoint = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
            pPoint.X = dXLL
            pPoint.Y = dYLL
            pPointColl.AddPoint(pPoint)

            guid = New System.Guid("00A5CB41-52DA-11D0-A8F2-00608C85EDE5")
            pPoint = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
            pPoint.X = dXLL
            pPoint.Y = dYUR
            pPointColl.AddPoint(pPoint)

            guid = New System.Guid("00A5CB41-52DA-11D0-A8F2-00608C85EDE5")
            pPoint = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
            pPoint.X = dXUR
            pPoint.Y = dYUR
            pPointColl.AddPoint(pPoint)

            guid = New System.Guid("00A5CB41-52DA-11D0-A8F2-00608C85EDE5")
            pPoint = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
            pPoint.X = dXUR
            pPoint.Y = dYLL
            pPointColl.AddPoint(pPoint)

            guid = New System.Guid("00A5CB41-52DA-11D0-A8F2-00608C85EDE5")
            pPoint = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
            pPoint.X = dXLL
            pPoint.Y = dYLL
            pPointColl.AddPoint(pPoint)

            Return pPy
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    Public Overloads Shared Function GetInMemoryWorkspace() As IWorkspace
        Dim pMemWksp As IWorkspace
        Dim pName As IName
        Dim pWkspFact As IWorkspaceFactory
        Dim pWkpName As IWorkspaceName

        Try
            ' Create an in-memory workspace factory.
            Dim guid As System.Guid
            ' The factory created from this class id is used as an IWorkspaceFactory. Create
            ' returns a workspace name, and opening it through IName yields the workspace. Returns
            ' Nothing on failure.
            guid = New System.Guid("7F2BC55C-B902-43D0-A566-AA47EA9FDA2C")
            pWkspFact = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
            pWkpName = pWkspFact.Create("null", "MyMemoryWKS", Nothing, 0)
            pName = pWkpName
            ' Open the IWorkspace for the in-memory workspace.
            pMemWksp = pName.Open()
            Return pMemWksp
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' Returns the area of the polygon with the vertex at iIndex removed. The input is cloned
    ''' first, so the caller's polygon is not changed even though it is passed ByRef.
    ''' </summary>
    Public Shared Function GetAreaWOPoint(ByRef pPolygon As IPolygon, ByVal iIndex As Integer) As Double
        Dim pArea As IArea
        Dim pClone As IClone
        Dim pPointCol As IPointCollection
        Dim pRnPolygon As IPolygon
        Dim pRnPointCol As IPointCollection
        Dim pRnPoly As IPolygon
        Try
            pClone = pPolygon
            pRnPolygon = pClone.Clone
            pPointCol = pRnPolygon
            pPointCol.RemovePoints(iIndex, 1)
            Dim guid As System.Guid
            guid = New System.Guid("00A5CB42-52DA-11D0-A8F2-00608C85EDE5")
            pRnPoly = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
            pRnPointCol = pRnPoly
            ' The remaining vertices are copied into a new polygon, and the area is read from that
            ' polygon rather than from the edited clone.
            pRnPointCol.AddPointCollection(pPointCol)

            pArea = pRnPoly

            GetAreaWOPoint = pArea.Area
        Catch ex As Exception
            ' Assigning Nothing to a Double gives 0, so a failure, such as an index out of range,
            ' returns 0.
            GetAreaWOPoint = Nothing
        Finally
            pRnPolygon = Nothing
            pRnPointCol = Nothing
            pRnPoly = Nothing
            pArea = Nothing
            ' Forces a collection and waits for finalizers so the temporary COM geometries are
            ' released before returning.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Function

    Public Shared Function FCHasZ(ByVal pFC As IFeatureClass, ByRef hasM As Boolean) As Boolean
        Try
            ' Z and M flags come from the geometry definition of the shape field. If that field is
            ' not found, the result is False and hasM keeps whatever the caller passed in.
            Dim i As Integer = pFC.Fields.FindField(pFC.ShapeFieldName)
            If i >= 0 Then
                Dim pField As IField = pFC.Fields.Field(i)
                Dim pGeoDef As IGeometryDef = pField.GeometryDef
                hasM = pGeoDef.HasM
                Return pGeoDef.HasZ
            End If
        Catch ex As Exception
            hasM = False
            Return False
        End Try
    End Function
    Public Shared Function PolygonPolylineIntersects(ByVal pPolygon As IPolygon, ByVal pPolyline As IPolyline) As IPointCollection
        Dim pTpoloOpr As ITopologicalOperator
        Dim pPointColl As IPointCollection

        Try

            pTpoloOpr = pPolygon
            ' Intersects at dimension 0, so the result is the point set where the line meets the
            ' polygon, read as a point collection. Returns Nothing on failure.
            pPointColl = pTpoloOpr.Intersect(pPolyline, esriGeometryDimension.esriGeometry0Dimension)
            PolygonPolylineIntersects = pPointColl
        Catch ex As Exception
            PolygonPolylineIntersects = Nothing
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Tries the FN_GRIDCODE constant, then "GridCode", then "Grid-Code", and returns -1 when none
    ''' of them exists.
    ''' </summary>
    Public Shared Function GetGridCodeFieldIndex(ByVal pTable As ITable) As Integer
        Dim iIFlow As Integer = pTable.Fields.FindField(ApConfig.FN_GRIDCODE)
        If iIFlow < 0 Then
            iIFlow = pTable.Fields.FindField("GridCode")
        End If
        If iIFlow < 0 Then
            iIFlow = pTable.Fields.FindField("Grid-Code")
        End If
        Return iIFlow
    End Function
    Public Shared Function GetRowByID(ByVal pTable As ITable, ByVal sID As String, Optional ByVal IDFld As String = "HYDROID") As IRow
        Dim pCursor As ICursor = Nothing
        Dim pQueryFilter As IQueryFilter
        Dim pRnRow As IRow
        Try
            Dim guid As System.Guid
            guid = New System.Guid("FDFEBD95-ED75-11D0-9A95-080009EC734B")
            pQueryFilter = Activator.CreateInstance(System.Type.GetTypeFromCLSID(guid))
            ' The ID is placed into the clause without quotes, so sID must be a numeric literal or
            ' text that already carries its own quotes.
            pQueryFilter.WhereClause = IDFld & "=" & sID
            ' A non-recycling cursor is used, so the returned row stays usable after the cursor is
            ' released in Finally. Only the first match is returned; it is Nothing when there is
            ' no match or the query fails.
            pCursor = pTable.Search(pQueryFilter, False)
            pRnRow = pCursor.NextRow
            Return pRnRow
        Catch ex As Exception
        Finally
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function
    Public Shared Function GetFCFullPath(ByVal pFC As IFeatureClass, _
                                         Optional ByRef sWKSPath As String = "", _
                                         Optional ByVal sFD As String = "") As String
        Dim pDS As IDataset
        Dim pFD As IFeatureDataset
        Dim pWKS As IWorkspace

        Try
            pDS = pFC
            pWKS = pDS.Workspace
            pFD = pFC.FeatureDataset
            sWKSPath = pWKS.PathName
            ' The backslash is added only when it is missing. Example: workspace C:\gis\basin.gdb,
            ' feature dataset Hydro and class Streams give C:\gis\basin.gdb\Hydro\Streams.
            sWKSPath = IIf(sWKSPath.EndsWith("\"), sWKSPath, sWKSPath & "\")
            If pFD Is Nothing Then
                sFD = ""
            Else
                sFD = pFD.Name
            End If
            ' The last part is the class's dataset name, not its alias.
            Return sWKSPath & IIf(sFD = "", "", sFD & "\") & pDS.Name
        Catch ex As Exception
            ' On failure the error is logged and the function returns Nothing.
            Write2Log("GetFCFullPath: " & ex.Message, False, -1L, True, "", Nothing)
        Finally

        End Try
    End Function
    Public Shared Function GetMeanCellSize(ByVal pRaster As IRaster) As Double
        Dim pRasterProps As IRasterProps

        Try
            pRasterProps = pRaster
            ' Averages the X and Y cell sizes; for example, 30 and 10 give 20. A failure returns
            ' Nothing, which for a Double is 0.
            Return (pRasterProps.MeanCellSize.X + pRasterProps.MeanCellSize.Y) / 2
        Catch ex As Exception
            Return Nothing
        Finally
            pRasterProps = Nothing
        End Try
    End Function

#End Region
End Class
