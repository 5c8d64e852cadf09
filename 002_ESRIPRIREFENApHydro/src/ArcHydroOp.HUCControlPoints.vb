' Spatial queries against a hydrologic unit polygon feature class: one method finds the chosen
' field's distinct values for every polygon a polyline crosses and can also collect where they
' meet, another reads that field for the polygon under one point, and a third stores a point as a
' new feature and writes its object ID into a parameter table. Both queries build an intersects
' filter on the class's shape field, read a non-recycling cursor, and release the filter and
' cursor as COM objects in Finally so they are freed even after an error. Errors are logged or put
' into the parameter table rather than thrown, so callers get back an empty or partial string or
' the table.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Partial Public Class ArcHydroOp

    ''' <summary>
    ''' Returns the distinct field values in cursor order, joined by commas, so polygons valued A,
    ''' B, A give "A,B". When bGetIntersectPoints is True, lstOfPoints gains one entry per
    ''' intersecting feature, repeats included, so its count can exceed the number of values in the
    ''' string.
    ''' </summary>
    Public Shared Function GetHUCControlPoints(ByVal pPolyline As Polyline, ByVal fcHucPoly As IFeatureClass, ByVal intFieldIndex As Integer, ByRef lstOfPoints As List(Of IPointCollection), Optional bGetIntersectPoints As Boolean = True) As String
        Dim t1 As Long = DateTime.Now.Ticks
        Dim pRelFeature As IFeature
        Dim pSpFilter As ISpatialFilter
        Dim pRelCursor As IFeatureCursor = Nothing
        Dim pHucIndex As String = ""
        Dim hucIndex As String = ""
        Dim pPointCol As IPointCollection
        Dim PPoint As IPoint
        Dim pLineCol As IPointCollection
        Dim pCopyPolyline As IPolyline
        Dim nPoint As Integer, i As Integer

        Try
            ApConfig.Write2Log("begin GetHUCControlPoints: pPolyline: " & CType(pPolyline, IPointCollection).PointCount & " fcHucPoly AliasName: " & fcHucPoly.AliasName & " intFieldIndex: " & intFieldIndex.ToString(), False, -1L, True, "", Nothing)
            ' A list is only created when the caller passes Nothing; an existing list is appended
            ' to, not cleared.
            If bGetIntersectPoints = True AndAlso lstOfPoints Is Nothing Then lstOfPoints = New List(Of IPointCollection)
            ' Records values already joined so a polygon value met twice is not repeated in the
            ' result.
            Dim hshProcessedHucIndex As Hashtable = New Hashtable()
            ' An empty polyline fails here on Point(0), and the outer Catch then returns an empty
            ' string.
            If CType(pPolyline, IPointCollection).Point(0).SpatialReference Is Nothing Then
                ApConfig.Write2Log("  pPolyline spatref is nothing", False, -1L, True, "", Nothing)
            Else
                ApConfig.Write2Log("  pPolyline spatref: " & CType(pPolyline, IPointCollection).Point(0).SpatialReference.Name, False, -1L, True, "", Nothing)
            End If
            pCopyPolyline = New Polyline()
            pLineCol = pPolyline
            nPoint = pLineCol.PointCount
            For i = 0 To nPoint - 1
                Dim pNewPoint As New Point()
                PPoint = pLineCol.Point(i)
                pNewPoint.X = PPoint.X
                pNewPoint.Y = PPoint.Y
            Next
            If pLineCol.Point(0).SpatialReference Is Nothing Then
                ApConfig.Write2Log("pPointCol.Point(0).SpatialReference Is Nothing", False, -1L, True, "", Nothing)
            Else
                ApConfig.Write2Log("pPolyline spatref: " & pLineCol.Point(0).SpatialReference.Name, False, -1L, True, "", Nothing)
            End If
            ApConfig.Write2Log("nPoint=" & nPoint, False, -1L, True, "", Nothing)
            pSpFilter = New SpatialFilter()
            pSpFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pSpFilter.GeometryField = fcHucPoly.ShapeFieldName
            pSpFilter.Geometry = pPolyline
            ' Passing False for recycling makes each NextFeature return its own feature object.
            pRelCursor = fcHucPoly.Search(pSpFilter, False)
            ApConfig.Write2Log("Search ", False, t1, True, "", Nothing)
            pRelFeature = pRelCursor.NextFeature
            ApConfig.Write2Log("NextFeature", False, t1, True, "", Nothing)
            If pRelFeature Is Nothing Then ApConfig.Write2Log("pIndexFeature is nothing", False, t1, True, "", Nothing)
            While Not (pRelFeature Is Nothing)
                ' A failure on one feature is logged and the loop moves on to the next feature, so
                ' one bad row does not end the search.
                Try
                    ' Prepending an empty string turns the field value into a String before it is
                    ' compared and joined.
                    pHucIndex = "" & pRelFeature.Value(intFieldIndex)
                    ApConfig.Write2Log(pHucIndex, False, t1, True, "", Nothing)
                    ' An empty field value leaves hucIndex empty, so the next value found starts
                    ' the list instead.
                    If hucIndex = "" Then
                        hucIndex = pHucIndex
                        ApConfigBasic.HashtableAddValue(hshProcessedHucIndex, pHucIndex, pHucIndex, False)
                    ElseIf ApConfigBasic.HashtableGetString(hshProcessedHucIndex, pHucIndex, "") = "" Then
                        hucIndex = hucIndex & "," & pHucIndex
                        ApConfigBasic.HashtableAddValue(hshProcessedHucIndex, pHucIndex, pHucIndex, False)
                    End If
                    If bGetIntersectPoints = True Then
                        ' ShapeCopy leaves the feature's own geometry untouched. Asking for
                        ' dimension 0 makes the result a point set, not line pieces, so each entry
                        ' holds the places where the line meets that polygon.
                        pPointCol = CType(pRelFeature.ShapeCopy, ITopologicalOperator2).Intersect(pPolyline, esriGeometryDimension.esriGeometry0Dimension)
                        lstOfPoints.Add(pPointCol)
                    End If
                Catch ex As Exception
                    ApConfig.Write2Log("GetHucControPoints:" & ex.ToString(), False, -1L, True, "", Nothing)
                End Try
                pRelFeature = pRelCursor.NextFeature
            End While
        Catch ex As Exception
            ' This clears pHucIndex, but the function returns hucIndex, so values gathered before
            ' the error are still returned.
            pHucIndex = ""
            ApConfig.Write2Log("getHucIndex: " & ex.ToString(), True, t1, True, "", Nothing)
        Finally
            If Not pSpFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpFilter)
                pSpFilter = Nothing
            End If
            If Not pRelCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRelCursor)
                pRelCursor = Nothing
            End If
            ' Bit 1 of WebDebug turns on the timing and result log.
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("getHucControlPoints: " & hucIndex, False, t1, True, "", Nothing)
        End Try
        GetHUCControlPoints = hucIndex
    End Function

    ''' <summary>
    ''' Returns the field value of the first polygon the cursor yields for the point. It returns an
    ''' empty string when no polygon intersects the point or the query fails, and any other polygons
    ''' that contain the point are ignored.
    ''' </summary>
    Public Shared Function getHucIndex(ByVal pPoint As IPoint, ByVal fcHucPoly As IFeatureClass, ByVal intFieldIndex As Integer) As String
        Dim t1 As Long = DateTime.Now.Ticks
        Dim pRelFeature As IFeature = Nothing
        Dim pSpFilter As ISpatialFilter = Nothing
        Dim pRelCursor As IFeatureCursor = Nothing
        Dim pHucIndex As String
        Dim TmpPoint As IPoint = Nothing

        Try
            ' The query point copies only X and Y from pPoint; no spatial reference is set on it
            ' here.
            TmpPoint = New Point
            TmpPoint.X = pPoint.X
            TmpPoint.Y = pPoint.Y

            pSpFilter = New SpatialFilter
            pSpFilter.Geometry = TmpPoint
            pSpFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            pSpFilter.GeometryField = fcHucPoly.ShapeFieldName
            pRelCursor = fcHucPoly.Search(pSpFilter, False)
            pRelFeature = pRelCursor.NextFeature
            If pRelFeature Is Nothing Then
                pHucIndex = ""
            Else
                ' A null field value cannot be assigned to a String, so the Catch turns it into an
                ' empty result.
                pHucIndex = pRelFeature.Value(intFieldIndex)
            End If
        Catch ex As Exception
            pHucIndex = ""
            ApConfig.Write2Log("getHucIndex: " & ex.ToString(), True, t1, True, "", Nothing)
        Finally
            If Not pSpFilter Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpFilter)
                pSpFilter = Nothing
            End If
            If Not pRelCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRelCursor)
                pRelCursor = Nothing
            End If

            If Not TmpPoint Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(TmpPoint)
                TmpPoint = Nothing
            End If

            ' The feature found is released as well, once its value has been read.
            If Not pRelFeature Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRelFeature)
                pRelFeature = Nothing
            End If
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("getHucIndex execution time", False, t1, True, "", Nothing)
        End Try
        getHucIndex = pHucIndex
    End Function


    ''' <summary>
    ''' Creates a late-bound COM object from its ProgID. It returns Nothing when creation fails, so
    ''' callers test the result instead of catching an error.
    ''' </summary>
    Public Shared Function TryToCreateObject(ByVal sOpName As String) As Object
        Try
            TryToCreateObject = CreateObject(sOpName)
        Catch
            TryToCreateObject = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Inserts pPoint as a new feature in the GlobalWatershedPoint class of the target workspace
    ''' and stores the new object ID under both LOID and MOID. It returns the same htParams table,
    ''' with an error entry added if something failed.
    ''' </summary>
    Public Function doDelineation(pPoint As IPoint, htParams As Hashtable) As Hashtable
        Dim t1 As Long = System.DateTime.Now.Ticks
        Dim paramNode As Xml.XmlNode
        Dim pEnsureworkspace As IWorkspace = Nothing
        Dim pFClass As IFeatureClass = Nothing
        Dim pFeature As IFeature = Nothing

        Try
            Dim sConfig As String = ApConfigBasic.HashtableGetString(htParams, "XMLCONFIG", "")
            Dim sModelName As String = ApConfigWork.pApProgMgr.ConfigNodeName(sConfig)
            paramNode = ApConfigWork.apProgMgr.GetFunctionParamNode(sModelName, "ExportToExcel", "ApLayers", "", "")
            Dim nLayers As Integer = 0
            If Not paramNode Is Nothing Then
                Dim layersOfExport As Dictionary(Of String, ApLayer) = ApConfigWork.apProgMgr.GetApLayers(paramNode, "TagName")
                nLayers = layersOfExport.Count
            End If

            s = CType(htParams.Item("TargetDataPath"), String)
            ' A path ending in .mdb, in any letter case, is opened as a file workspace. Any other
            ' value is handed on as a connection string, split into pairs by ";" and "=".
            If (UCase(s)).EndsWith(".MDB") Then
                pEnsureworkspace = ApConfigWork.apProgMgr.pUtils.OpenVectorWorkSpace(CType(htParams.Item("TargetDataPath"), String), 0)
            Else
                pEnsureworkspace = ApConfig.OpenSDEWorkspace(s, ";", "=")
            End If

            pFClass = CType(pEnsureworkspace, IFeatureWorkspace).OpenFeatureClass("GlobalWatershedPoint")
            pFeature = pFClass.CreateFeature()
            pFeature.Shape = pPoint
            ' Store writes the new row to the class, and its object ID is then copied into the
            ' table twice.
            pFeature.Store()
            HashtableAddValue(htParams, "LOID", pFeature.OID, True)
            HashtableAddValue(htParams, "MOID", pFeature.OID, True)

            ' Released here on success and set to Nothing so that the Finally does not release
            ' them a second time.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pFClass)
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pEnsureworkspace)
            pFeature = Nothing
            pFClass = Nothing
            pEnsureworkspace = Nothing
        Catch ex As Exception
            ' The error text goes into the returned table under a key starting with "ERR:", so the
            ' caller sees the failure there rather than as an exception.
            If htParams Is Nothing Then htParams = New Hashtable()
            If Not htParams Is Nothing Then HashtableAddValue(htParams, "ERR: ApHydroServer.ApHydroFunctions.doDelineation", ex.ToString, False)
        Finally
            ' Bit 8 adds the elapsed time to the table, passing 10000000, the number of ticks in a
            ' second, with the "s" suffix.
            If (ApConfigBasic.WebDebug And 8) = 8 Then
                HashtableAddValue(htParams, "ds_doDelineation", ApConfigBasic.GetDSMsg(t1, -1L, 10000000L, "0.00", "s"), False)
            End If
            If (ApConfigBasic.WebDebug And 1) = 1 Then ApConfig.Write2Log("doDelineation: ", False, t1, True, "", Nothing)
            If Not pFeature Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeature)
            If Not pFClass Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFClass)
            If Not pEnsureworkspace Is Nothing Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pEnsureworkspace)

            ' Forces a full garbage collection on every call, the error path included.
            GC.Collect()
        End Try
        doDelineation = htParams
    End Function
End Class
