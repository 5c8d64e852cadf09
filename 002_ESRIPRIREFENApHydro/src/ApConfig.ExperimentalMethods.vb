#Region "Imports"
Imports System.IO

Imports ESRI.PRIREFEN.ApFramework

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.NetworkAnalysis
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.PRIREFEN.ApUniqueIDMgr

#End Region

''' <summary>
'''  This module is to include all configurations for this PRIREFEN data model
''' </summary>
Partial Public Class ApConfig
    Inherits ApConfigWork

#Region "Experimental Methods"

    ''' <summary>
    ''' Builds a closed ring lower-left, upper-left, upper-right, lower-right and back to
    ''' lower-left, which runs clockwise as ArcObjects expects for exterior rings. Example:
    ''' (0,0,10,5) gives (0,0),(0,5),(10,5),(10,0),(0,0). Any error returns Nothing.
    ''' </summary>
    Public Shared Function Rect2Polygon(ByVal dXLL As Double, ByVal dYLL As Double, ByVal dXUR As Double, ByVal dYUR As Double) As IPolygon
        Try
            Dim pPolygon As IPolygon
            pPolygon = New Polygon
            Dim pPntCol As IPointCollection
            pPntCol = pPolygon

            Dim pPnt As IPoint
            pPnt = New Point
            pPnt.X = dXLL
            pPnt.Y = dYLL
            pPntCol.AddPoint(pPnt)

            pPnt = New Point
            pPnt.X = dXLL
            pPnt.Y = dYUR
            pPntCol.AddPoint(pPnt)

            pPnt = New Point
            pPnt.X = dXUR
            pPnt.Y = dYUR
            pPntCol.AddPoint(pPnt)

            pPnt = New Point
            pPnt.X = dXUR
            pPnt.Y = dYLL
            pPntCol.AddPoint(pPnt)

            pPnt = New Point
            pPnt.X = dXLL
            pPnt.Y = dYLL
            ' The first point is repeated to close the ring.
            pPntCol.AddPoint(pPnt)

            Return pPolygon
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Create a new in-memory workspace geodatabase
    ''' </summary>
    ''' <returns>IWorkspace</returns>
    ''' <remarks>This function creates a in-memory workspace and returns it.</remarks>
    Public Shared Function GetInMemoryWorkspace() As IWorkspace

        Try

            Dim pWorkspaceFactory As IWorkspaceFactory
            pWorkspaceFactory = New InMemoryWorkspaceFactory
            Dim pName As IName
            ' Each call creates and opens a new workspace named "MyMemoryWKS". Failure returns
            ' Nothing.
            pName = pWorkspaceFactory.Create("null", "MyMemoryWKS", Nothing, 0)

            Dim pWorkspace As IWorkspace
            pWorkspace = pName.Open

            Return pWorkspace

        Catch ex As Exception
            Return Nothing
        End Try


    End Function

    ''' <summary>
    ''' Calculate the area of polygon ignoring the specific point (iIndex)
    ''' </summary>
    ''' <param name="pPolygon">IPolygon</param>
    ''' <param name="iIndex">The index of the point to be ignored for area calculation.</param>
    Public Shared Function GetAreaWOPoint(ByRef pPolygon As IPolygon, ByVal iIndex As Integer) As Double
        Dim pPolygon2 As IPolygon
        Dim pNewPC As IPointCollection
        Dim pOutPolygon As IPolygon
        Dim pArea As IArea
        Try
            Dim pClone As IClone
            ' The polygon is cloned so the caller's geometry keeps all its points, even though
            ' it is passed ByRef.
            pClone = pPolygon

            pPolygon2 = pClone.Clone

            Dim pPC As IPointCollection
            pPC = pPolygon2
            ' An out-of-range iIndex throws, and the function then returns 0, the same value
            ' as a zero-area result.
            pPC.RemovePoints(iIndex, 1)

            pOutPolygon = New Polygon
            pNewPC = pOutPolygon
            ' The remaining points go into a new polygon, so the area covers the reduced point
            ' list only.
            pNewPC.AddPointCollection(pPC)

            pArea = pOutPolygon

            Return pArea.Area
        Catch ex As Exception
            Return 0
        Finally
            pPolygon2 = Nothing
            pNewPC = Nothing
            pOutPolygon = Nothing
            pArea = Nothing
            ' Every call forces a full garbage collection, so calling this once per vertex
            ' means one collection per vertex.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Function

    ''' <summary>
    ''' Find out if a featureclass is a ZAware featureclass
    ''' </summary>
    ''' <param name="pFC">IFeatureClass</param>
    ''' <param name="hasM">M exists.  This is passed ByRef.</param>
    ''' <returns>Boolean</returns>
    Public Shared Function FCHasZ(ByVal pFC As IFeatureClass, ByRef hasM As Boolean) As Boolean
        Try
            Dim iShapeFldIdx As Integer = pFC.Fields.FindField(pFC.ShapeFieldName)
            ' If the shape field is not found, the function falls through, returning False and
            ' leaving hasM as passed in.
            If iShapeFldIdx >= 0 Then
                Dim pShapeFld As IField = pFC.Fields.Field(iShapeFldIdx)
                Dim pGeoDef As IGeometryDef = pShapeFld.GeometryDef
                hasM = pGeoDef.HasM
                Return pGeoDef.HasZ
            End If
        Catch ex As Exception
            hasM = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Return the intersecting points between a polgyon and polyline.
    ''' </summary>
    ''' <param name="pPolygon">IPolygon</param>
    ''' <param name="pPolyline">IPolyline</param>
    ''' <returns>The points of intersection.  This can be nothing.</returns>
    Public Shared Function PolygonPolylineIntersects(ByVal pPolygon As IPolygon, ByVal pPolyline As IPolyline) As IPointCollection
        Try
            Dim pTO As ITopologicalOperator = pPolygon
            ' Dimension 0 returns the crossing points as a multipoint, which can be used as a
            ' point collection.
            Return pTO.Intersect(pPolyline, esriGeometryDimension.esriGeometry0Dimension)
        Catch ex As Exception
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' To copy all attributes from one row to another
    ''' </summary>
    ''' <param name="pRowTarget">Target row object, which needs fields to be copied.</param>
    ''' <param name="pRowSource">Source row object</param>
    ''' <returns>Function returns all successful, then returns true</returns>
    Public Shared Function CopyAttributes(ByRef pRowTarget As IRow, _
        ByVal pRowSource As IRow, _
        ByVal lExcludedFields As List(Of String)) As Boolean
        Dim bSuccess As Boolean = True
        Dim bIsEditable As Boolean
        For i As Integer = 0 To pRowSource.Fields.FieldCount - 1
            Dim pField As IField = pRowSource.Fields.Field(i)
            bIsEditable = False

            Try
                Dim iTargetFidx As Integer = pRowTarget.Fields.FindField(pField.Name)
                If iTargetFidx >= 0 Then
                    Select Case pField.Type
                        ' Blob, geometry and OID fields are never copied. Fields absent from
                        ' the target are skipped silently.
                        Case esriFieldType.esriFieldTypeBlob, esriFieldType.esriFieldTypeGeometry, esriFieldType.esriFieldTypeOID
                            Continue For
                    End Select
                    ' Exclusion entries are matched against the upper-cased field name, so the
                    ' list must hold upper-case names. A null list copies every eligible
                    ' field.
                    If lExcludedFields IsNot Nothing AndAlso lExcludedFields.Contains(pField.Name.ToUpper) Then
                        bIsEditable = False
                    Else
                        bIsEditable = True
                    End If

                    If bIsEditable Then
                        ' This only sets the value in memory; the caller must Store the target
                        ' row. A failure on one field makes the result False, but the loop
                        ' goes on with the rest.
                        pRowTarget.Value(iTargetFidx) = pRowSource.Value(i)
                    End If

                End If
            Catch ex As Exception
                bSuccess = False
            End Try

        Next

        Return bSuccess
    End Function

    ''' <summary>
    ''' Get GrdiCode fieldIndex
    ''' fn_GridCode may be named as "GRID-CODE" "GridCode" or "Grid-Code" or "gridcode" or "GRIDCODE"
    ''' </summary>
    ''' <param name="pTable">ITable</param>
    ''' <remarks>3/21/2012 added new function to get Gridcode field index</remarks>
    Public Shared Function GetGridCodeFieldIndex(ByVal pTable As ITable) As Integer
        ' Names are tried in this order: FN_GRIDCODE, "GridCode", then "Grid-Code". -1 means
        ' none was found.
        Dim lResult As Integer = pTable.Fields.FindField(FN_GRIDCODE)
        If lResult < 0 Then
            lResult = pTable.Fields.FindField("GridCode")
        End If
        If lResult < 0 Then
            lResult = pTable.Fields.FindField("Grid-Code")
        End If
        Return lResult
    End Function

    ''' <summary>
    ''' Get the row from the table given the ID. 
    ''' </summary>
    ''' <param name="pTable">ITable.  The table to look at.</param>
    ''' <param name="sID">String.  The ID to search for.</param>
    ''' <param name="IDFld">String.  Optional.  The ID field.  Default is "HYDROID"</param>
    ''' <remarks>Created 4/9/2009</remarks>
    Public Shared Function GetRowByID(ByVal pTable As ITable, ByVal sID As String, Optional ByVal IDFld As String = "HYDROID") As IRow
        Dim pCursor As ICursor = Nothing
        Dim pRow As IRow = Nothing

        Try
            Dim pQF As IQueryFilter = Nothing
            Try
                pQF = New QueryFilter
                ' The ID is concatenated without quotes, so sID must be a numeric literal or
                ' arrive already quoted when the ID field is text.
                pQF.WhereClause = IDFld & "=" & sID
                ' A non-recycling cursor is used so the returned row stays valid after the
                ' cursor is released below. Only the first match is returned, and errors give
                ' Nothing.
                pCursor = pTable.Search(pQF, False)
                pRow = pCursor.NextRow
            Catch ex As Exception
            End Try
        Finally
            If pCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        Return pRow

    End Function

    ''' <summary>
    ''' Get the full path of feature class, this will auto populate the workspace path to sWKSPath
    ''' </summary>
    ''' <param name="pFC">IFeatureClass</param>
    ''' <param name="sWKSPath">String.  Optional.  The workspace path and file name.</param>
    ''' <param name="sFD">String.  Optional.  The feature dataset name, "" if no.</param>
    ''' <returns>String.  The full path of feature class</returns>
    Public Shared Function GetFCFullPath(ByVal pFC As IFeatureClass, Optional ByRef sWKSPath As String = "", Optional ByVal sFD As String = "") As String
        Try
            Dim pFDS As IFeatureDataset
            Dim pDS As IDataset = pFC
            Dim pWKS As IWorkspace = pDS.Workspace

            pFDS = pFC.FeatureDataset

            sWKSPath = pWKS.PathName
            sWKSPath = IIf(sWKSPath.EndsWith("\"), sWKSPath, sWKSPath & "\")
            ' Any sFD passed in is overwritten from the feature class's own dataset, so the
            ' argument never affects the result.
            If pFDS Is Nothing Then sFD = "" Else sFD = pFDS.Name

            ' The path is built from the dataset name, not AliasName. Example: workspace
            ' "D:\gis\basin.gdb", dataset "Hydro" and feature class name "Streams" give
            ' "D:\gis\basin.gdb\Hydro\Streams". Without a dataset the result is
            ' "D:\gis\basin.gdb\Streams".
            GetFCFullPath = sWKSPath & IIf(sFD = "", "", sFD & "\") & pDS.Name

        Catch ex As Exception
            ' The return value stays unset, so the caller gets Nothing after the error is
            ' logged.
            Write2Log("GetFCFullPath: " & ex.Message, False, -1L, True, "", Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Get the Average Cellsize (X, Y sizes, average).
    ''' </summary>
    ''' <param name="pRaster">IRaster.  The Input Raster.</param>
    ''' <returns>Double.  The cellsize</returns>
    Public Shared Function GetMeanCellSize(ByVal pRaster As IRaster) As Double
        Dim pRasterProps As IRasterProps

        Try
            pRasterProps = pRaster
            ' X and Y cell sizes are averaged, e.g. 30 and 10 give 20. On error, Nothing
            ' converts to 0.0 for a Double.
            Return (pRasterProps.MeanCellSize.X + pRasterProps.MeanCellSize.Y) / 2
        Catch ex As Exception
            Return Nothing
        Finally
            pRasterProps = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Make Sure a Featureclass Has the From and To Node set.
    ''' </summary>
    ''' <param name="pFC">IFeatureclass.  The featureclass.</param>
    ''' <param name="FromNodeField">String.  Optional.  The From Node Field.  Default is "FROM_NODE"</param>
    ''' <param name="ToNodeField">String.  Optional.  The To Node field.  Default is "TO_NODE"</param>
    ''' <returns>Boolean.  True if the FC has correct From To Nodes.</returns>
    Public Shared Function MakeSureFromToNodeIsSet(ByVal pFC As IFeatureClass, _
        Optional ByVal FromNodeField As String = "FROM_NODE", _
        Optional ByVal ToNodeField As String = "TO_NODE") As Boolean

        Dim pGPUtils As IGPUtilities2
        Dim pGP As IGeoProcessor = Nothing
        Dim pVarArray As IVariantArray
        Dim bCalculate As Boolean
        Dim pResult As IGeoProcessorResult
        Dim iFromNodeIdx As Integer
        Dim iToNodeIdx As Integer
        Dim sWC As String
        Dim sLayerName As String
        Dim bOverwrite As Boolean
        Dim bAddOutputs As Boolean

        Try
            pGPUtils = New GPUtilities
            pGP = New GeoProcessor
            pVarArray = New VarArray
            ' The geoprocessor settings are saved here and restored in Finally, so the
            ' caller's overwrite and map-output behaviour is unchanged even when a tool fails.
            bOverwrite = pGP.OverwriteOutput
            bAddOutputs = pGP.AddOutputsToMap
            pGP.AddOutputsToMap = False
            ' Overwrite lets the temporary layer name FCHASNULL be reused on later calls.
            pGP.OverwriteOutput = True

            pVarArray = New VarArray

            ' An empty name falls back to the module constants rather than the defaults in the
            ' signature.
            If FromNodeField = "" Then FromNodeField = FN_FROM_NODE
            If ToNodeField = "" Then ToNodeField = FN_TO_NODE

            iFromNodeIdx = pFC.Fields.FindField(FromNodeField)
            iToNodeIdx = pFC.Fields.FindField(ToNodeField)

            If iFromNodeIdx < 0 Then
                pVarArray = New VarArray
                pVarArray.Add(pFC)
                pVarArray.Add(FromNodeField)
                pVarArray.Add("LONG")
                ' These are positional AddField parameters. The blanks keep default precision,
                ' scale, length and alias, and the field is nullable so existing rows start as
                ' null.
                pVarArray.Add("")
                pVarArray.Add("")
                pVarArray.Add("")
                pVarArray.Add("")
                pVarArray.Add("NULLABLE")
                pVarArray.Add("")

                pGP.Execute("AddField_management", pVarArray, Nothing)
                ' A newly added field holds no values, so every row must be computed.
                bCalculate = True
            End If

            If iToNodeIdx < 0 Then
                pVarArray = New VarArray
                pVarArray.Add(pFC)
                pVarArray.Add(ToNodeField)
                pVarArray.Add("LONG")
                pVarArray.Add("")
                pVarArray.Add("")
                pVarArray.Add("")
                pVarArray.Add("")
                pVarArray.Add("NULLABLE")
                pVarArray.Add("")

                pGP.Execute("AddField_management", pVarArray, Nothing)
                bCalculate = True
            End If

            If Not bCalculate Then
                ' When both fields already exist, rows with a null in either field are
                ' counted. Any such row, or a count that cannot be parsed, triggers a full
                ' recompute.
                sWC = "( " & FromNodeField & " is Null ) or ( " & ToNodeField & " is Null )"
                sLayerName = "FCHASNULL"

                pVarArray = New VarArray
                pVarArray.Add(pFC)
                pVarArray.Add(sLayerName)
                pVarArray.Add(sWC)
                pGP.Execute("MakeFeatureLayer_management", pVarArray, Nothing)

                pVarArray = New VarArray
                pVarArray.Add(sLayerName)
                pResult = pGP.Execute("GetCount_management", pVarArray, Nothing)
                s = pResult.GetOutput(0).GetAsText

                If Not Integer.TryParse(s, i) Then
                    bCalculate = True
                Else
                    If i > 0 Then
                        bCalculate = True
                    End If
                End If
            End If

            If bCalculate Then
                s = ""
                ' This runs only when fields were added or nulls were found. Any exception
                ' here or from a tool returns False.
                SetFromToNodeDict(pFC, FromNodeField, ToNodeField, s, "0.000000")
            End If

            Return True
        Catch ex As Exception
            Return False
        Finally
            If pGP IsNot Nothing Then
                pGP.AddOutputsToMap = bAddOutputs
                pGP.OverwriteOutput = bOverwrite
            End If
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns the part of the line left after trimming byDist along its length from one or
    ''' both ends.
    ''' </summary>
    Public Shared Function shrinkPolyLine(ByVal pPolyline As IPolyline, ByVal byDist As Double, Optional ByVal opType As Integer = 0) As IPolyline
        Dim dDist1 = 0.0
        Dim dDist2 As Double
        Try
            Dim tPolyLine As New Polyline
            Dim dLen = pPolyline.Length

            ' Distances are absolute, not ratios, because asRatio is False. For length 100 and
            ' byDist 10, opType 0 keeps 10 to 90, 1 keeps 10 to 100 and 2 keeps 0 to 90. Any
            ' other opType leaves both distances at 0.
            Select Case opType
                Case 0 ' from both ends
                    dDist2 = dLen - byDist
                    dDist1 = byDist
                Case 1
                    dDist1 = byDist
                    dDist2 = dLen
                Case 2
                    dDist1 = 0.0
                    dDist2 = dLen - byDist
            End Select

            pPolyline.GetSubcurve(dDist1, dDist2, False, tPolyLine)
            Return tPolyLine
        Catch ex As Exception
            ' On failure the input polyline itself is returned, not a copy.
            Return pPolyline
        End Try
    End Function

End Class
