' Collects shared geometry, table and raster helpers used by the rest of the configuration class,
' together with enums for line thinning, crossing-point actions and river quality checks. Every
' helper is a Shared function that takes ArcObjects interfaces, works on them directly and reports
' failure through a return value such as Nothing, 0.0 or False rather than by raising. Cursors are
' released in Finally blocks. MakeSureFromToNodeIsSet switches geoprocessor settings and restores
' them, so callers see those settings unchanged afterwards.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework

''' <summary>
''' Application configurations
''' </summary>
''' <remarks></remarks>
Partial Public Class ApConfig
    Inherits ApFramework.ApConfigWork

    ''' <summary>
    ''' No values are assigned, so MaxNumberOfVertices is 0 and FractionOfVertices is 1.
    ''' </summary>
    Public Enum LineThinningType
        MaxNumberOfVertices
        FractionOfVertices
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so a zero or default value matches none of these actions.
    ''' </summary>
    Public Enum XPointActionType
        Trim = 1
        Extend = 2
        Split = 3
    End Enum

    ''' <summary>
    ''' Each value is a distinct power of two, so several checks can be combined and tested as bit
    ''' flags; for example a result of 9 means VerticesWithinCell (1) plus OutletLinesTooShort (8).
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

    ''' <summary>
    ''' Return envelope enclosed by a set of polygons or points, against the passed objects.
    ''' </summary>
    ''' <param name="pFC">Feature class</param>
    ''' <param name="intIDs">Container or array containing object ID integers</param>
    ''' <returns>Return a enclosing envelope</returns>
    ''' <remarks></remarks>
    Public Shared Function GetBoundingRect(ByVal pFC As IFeatureClass, ByVal intIDs() As Integer) As IEnvelope
        ' The min/max accumulators start at the opposite extremes, so the check after the loop can
        ' tell whether any feature contributed.
        Dim pNewFeature As IFeature
        Dim pPoint As IPoint
        Dim dXMin As Double = Double.MaxValue
        Dim dYMin As Double = Double.MaxValue
        Dim dXMax As Double = Double.MinValue
        Dim dYMax As Double = Double.MinValue
        Dim dXLL As Double : Dim dYLL As Double
        Dim dXUR As Double : Dim dYUR As Double
        Dim pGeometry As IGeometry
        Dim pRowEnv As IEnvelope = New EnvelopeClass()
        Dim pEnv As IEnvelope = New EnvelopeClass()
        Dim pCursor As IFeatureCursor = Nothing
        Dim iCount As Integer = 0

        Try

            ' With a non-empty ID array only those features are read; with Nothing or an empty
            ' array every feature in the class is scanned.
            If intIDs IsNot Nothing AndAlso intIDs.Length > 0 Then
                Dim iTotal As Integer = intIDs.Length
                pCursor = pFC.GetFeatures(intIDs, False)
            Else
                Dim iTotal As Integer = pFC.FeatureCount(Nothing)
                pCursor = pFC.Search(Nothing, False)
            End If

            ' Any exception inside the loop skips only that feature, so one unreadable shape does
            ' not stop the scan.
            pNewFeature = pCursor.NextFeature()
            Do Until pNewFeature Is Nothing
                Try

                    pGeometry = pNewFeature.Shape

                    ' Points are read by coordinate because a point has no useful extent; for
                    ' points (2,5) and (7,1) the bounds become X 2..7 and Y 1..5.
                    If TypeOf pGeometry Is IPoint Then
                        pPoint = pNewFeature.Shape

                        ' The first contributing feature seeds all four bounds; later ones only
                        ' widen them.
                        If iCount = 0 Then
                            dXMin = pPoint.X
                            dXMax = pPoint.X
                            dYMin = pPoint.Y
                            dYMax = pPoint.Y
                            iCount += 1
                        Else
                            dXLL = pPoint.X
                            dYLL = pPoint.Y

                            If dXLL < dXMin Then
                                dXMin = dXLL
                            End If

                            If dXLL > dXMax Then
                                dXMax = dXLL
                            End If

                            If dYLL < dYMin Then
                                dYMin = dYLL
                            End If

                            If dYLL > dYMax Then
                                dYMax = dYLL
                            End If

                            iCount += 1
                        End If
                    Else
                        ' Non-point shapes contribute their own envelope, merged into the running
                        ' bounds by taking the smaller minimums and larger maximums.
                        If iCount = 0 Then
                            pRowEnv = pGeometry.Envelope
                            dXMin = pRowEnv.XMin
                            dXMax = pRowEnv.XMax
                            dYMin = pRowEnv.YMin
                            dYMax = pRowEnv.YMax
                            iCount += 1
                        Else
                            pRowEnv = pGeometry.Envelope
                            dXMin = If(pRowEnv.XMin < dXMin, pRowEnv.XMin, dXMin)
                            dXMax = If(pRowEnv.XMax > dXMax, pRowEnv.XMax, dXMax)
                            dYMin = If(pRowEnv.YMin < dYMin, pRowEnv.YMin, dYMin)
                            dYMax = If(pRowEnv.YMax > dYMax, pRowEnv.YMax, dYMax)
                            iCount += 1
                        End If
                    End If
                Catch ex As Exception
                    'pass down
                End Try
                pNewFeature = pCursor.NextFeature()
            Loop

            ' A fresh envelope is returned, so when no feature was read its coordinates are never
            ' set and it stays empty.
            pRowEnv = New EnvelopeClass()

            If dXMin < Double.MaxValue Then
                pRowEnv.XMin = dXMin
                pRowEnv.XMax = dXMax
                pRowEnv.YMin = dYMin
                pRowEnv.YMax = dYMax
            End If

        Catch ex As Exception
            'pass down
        Finally
            ' The cursor is released here even when the search or the loop fails, which keeps the
            ' feature class from holding an open cursor.
            If pCursor IsNot Nothing Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

        Return pRowEnv

    End Function

    ''' <summary>
    ''' Return a polygon with points as the input rectangle
    ''' </summary>
    ''' <param name="dXLL"></param>
    ''' <param name="dYLL"></param>
    ''' <param name="dXUR"></param>
    ''' <param name="dYUR"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function Rect2Polygon(ByVal dXLL As Double, ByVal dYLL As Double, ByVal dXUR As Double, ByVal dYUR As Double) As IPolygon

        Dim pResultPolygon As IPolygon
        Dim pPt As IPoint

        Try
            ' The ring runs lower-left, upper-left, upper-right, lower-right and back to
            ' lower-left, which is clockwise; for (0,0)-(2,1) the points are
            ' (0,0),(0,1),(2,1),(2,0),(0,0).
            pResultPolygon = New PolygonClass()
            With CType(pResultPolygon, IPointCollection)
                pPt = New PointClass()
                pPt.X = dXLL
                pPt.Y = dYLL
                .AddPoint(pPt)
                pPt = New PointClass()
                pPt.X = dXLL
                pPt.Y = dYUR
                .AddPoint(pPt)
                pPt = New PointClass()
                pPt.X = dXUR
                pPt.Y = dYUR
                .AddPoint(pPt)
                pPt = New PointClass()
                pPt.X = dXUR
                pPt.Y = dYLL
                .AddPoint(pPt)
                pPt = New PointClass()
                pPt.X = dXLL
                pPt.Y = dYLL
                .AddPoint(pPt)
            End With
        Catch ex As Exception
            Return Nothing
        End Try

        Return pResultPolygon

    End Function

    ''' <summary>
    ''' Returns an in-memory workspace
    ''' </summary>
    ''' <returns>An IWorkspace interface or nothing (if failed to create the workspace)</returns>
    ''' <remarks></remarks>
    Public Shared Function GetInMemoryWorkspace() As IWorkspace
        Dim pWS As IWorkspace = Nothing
        Dim pName As IName
        Dim pWSF As IWorkspaceFactory

        Try
            pWSF = New InMemoryWorkspaceFactory()

            ' Each call creates and opens a new in-memory workspace; on any failure the caller
            ' gets Nothing instead of an exception.
            pName = pWSF.Create("null", "MyMemoryWKS", Nothing, 0)

            pWS = pName.Open()

        Catch ex As Exception
            Return Nothing
        End Try

        Return pWS

    End Function

    ''' <summary>
    ''' Return area of a polygon without the specified point
    ''' </summary>
    ''' <param name="pPolygon">Reference to an IPolygon interface</param>
    ''' <param name="iIndex">Index of the point</param>
    ''' <returns>Double - polygon area</returns>
    ''' <remarks></remarks>
    Public Shared Function GetAreaWOPoint(ByRef pPolygon As IPolygon, ByVal iIndex As Integer) As Double
        Dim pPC As IPointCollection
        Dim pPolyNew As IPolygon

        Try
            ' The polygon is cloned first, so removing a vertex never changes the caller's polygon
            ' even though it is passed ByRef.
            pPC = CType(CType(pPolygon, IClone).Clone, IPolygon)
            ' An index outside the vertex range throws and is caught below, so the function then
            ' returns 0.0.
            pPC.RemovePoints(iIndex, 1)
            pPolyNew = New PolygonClass()
            ' The reduced vertex list is copied into a new polygon, and the area is read from that
            ' polygon.
            CType(pPolyNew, IPointCollection).AddPointCollection(pPC)
            GetAreaWOPoint = CType(pPolyNew, IArea).Area
        Catch ex As Exception
            GetAreaWOPoint = 0.0
        Finally
            ' A full garbage collection and finalizer wait run on every call, success or failure,
            ' so calling this in a tight loop is costly.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try

    End Function

    ''' <summary>
    ''' Check if the feature class has z values
    ''' </summary>
    ''' <param name="pFC">feature class</param>
    ''' <param name="hasM">by ref return m value</param>
    ''' <returns>True, if hasZ;</returns>
    ''' <remarks></remarks>
    Public Shared Function FCHasZ(pFC As IFeatureClass, ByRef hasM As Boolean) As Boolean
        Dim fldIndex As Integer = 0
        Dim gdf As IGeometryDef

        Try
            'set index of field representing shape data
            fldIndex = pFC.Fields.FindField(pFC.ShapeFieldName)

            ' When the shape field is not found, the function ends without a Return, giving False
            ' and leaving hasM as the caller passed it.
            If fldIndex >= 0 Then
                'set up geometric definition for current feature class
                gdf = pFC.Fields.Field(fldIndex).GeometryDef
                hasM = gdf.HasM
                Return gdf.HasZ
            End If
        Catch ex As Exception
            hasM = False
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns vertices of intersection point with the polygon
    ''' </summary>
    ''' <param name="pPolygon"></param>
    ''' <param name="pPolyline"></param>
    ''' <returns>Could be nothing, but if not, then points collection</returns>
    ''' <remarks></remarks>
    Public Shared Function PolygonPolylineIntersects(pPolygon As IPolygon, pPolyline As IPolyline) As IPointCollection
        Dim pTopoOp As ITopologicalOperator
        Dim pBndry As IGeometry

        Try
            pTopoOp = pPolygon
            ' Intersecting at dimension 0 yields only the points where the line meets the polygon,
            ' which is why the result can be handed back as a point collection.
            pBndry = pTopoOp.Intersect(pPolyline, esriGeometryDimension.esriGeometry0Dimension)
            Return pBndry
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Copy Attributes
    ''' </summary>
    ''' <param name="pRowTarget"></param>
    ''' <param name="pRowSource"></param>
    ''' <param name="lExcludedFields"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function CopyAttributes(ByRef pRowTarget As IRow, pRowSource As IRow, Optional lExcludedFields As List(Of String) = Nothing) As Boolean
        Dim idxFld As Integer
        Dim j As Integer
        Dim pField As IField
        Dim lType As esriFieldType
        Dim lFldIndex As Integer
        Dim bMustCopy As Boolean
        Dim bOK As Boolean = True

        ' Fields are matched by name, so source and target may have different layouts; source
        ' fields missing from the target are skipped.
        For idxFld = 0 To pRowSource.Fields.FieldCount - 1
            pField = pRowSource.Fields.Field(idxFld)
            bMustCopy = False
            Try
                lFldIndex = pRowTarget.Fields.FindField(pField.Name)
                If lFldIndex >= 0 Then
                    lType = pField.Type
                    ' Blob, geometry and object ID fields are never copied, so the target keeps
                    ' its own shape and identity.
                    If lType = esriFieldType.esriFieldTypeBlob OrElse
                       lType = esriFieldType.esriFieldTypeGeometry OrElse
                       lType = esriFieldType.esriFieldTypeOID Then
                        Continue For
                    End If
                    ' The field name is uppercased before lookup, so entries in the exclusion list
                    ' only match when written in upper case.
                    If lExcludedFields IsNot Nothing AndAlso lExcludedFields.Contains(pField.Name.ToUpper) Then
                        bMustCopy = False
                    Else
                        bMustCopy = True
                    End If
                    If bMustCopy Then
                        pRowTarget.Value(lFldIndex) = pRowSource.Value(idxFld)
                    End If
                End If
            Catch ex As Exception
                ' A failing field marks the whole copy as not OK, but the loop keeps copying the
                ' remaining fields.
                bOK = False
            End Try
        Next

        Return bOK
    End Function

    Public Shared Function GetGridCodeFieldIndex(pTable As ITable) As Integer
        Dim gridcodeIndex As Integer

        ' The configured name is tried first, then two spellings as fallbacks; a negative result
        ' means none of the three exists.
        gridcodeIndex = pTable.Fields.FindField(FN_GRIDCODE)
        If gridcodeIndex < 0 Then
            gridcodeIndex = pTable.Fields.FindField("GridCode")
            If gridcodeIndex < 0 Then
                gridcodeIndex = pTable.Fields.FindField("Grid-Code")
            End If
        End If
        Return gridcodeIndex
    End Function

    ''' <summary>
    ''' Get a row from the active table
    ''' </summary>
    ''' <param name="pTable"></param>
    ''' <param name="sID"></param>
    ''' <param name="IDFld"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRowByID(pTable As ITable, sID As String, Optional IDFld As String = "HYDROID") As IRow
        Dim pCursor As ICursor = Nothing
        Dim pTableDef As IQueryFilter
        Dim pFilter As QueryFilterClass

        Try
            pFilter = New QueryFilterClass()
            ' The ID is placed into the where clause without quotes, so this form matches a
            ' numeric ID field such as the default HYDROID.
            pFilter.WhereClause = IDFld & "=" & sID
            pTableDef = pFilter
            pCursor = pTable.Search(pTableDef, False)
            ' Only the first matching row is returned; with no match NextRow gives Nothing, and an
            ' exception also ends in Nothing.
            Return pCursor.NextRow

        Catch ex As Exception
            'pass down
        Finally
            If pCursor IsNot Nothing Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Return full path of a input feature class
    ''' </summary>
    ''' <param name="pFC"></param>
    ''' <param name="sWKSPath"></param>
    ''' <param name="sFD"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFCFullPath(pFC As IFeatureClass, Optional ByRef sWKSPath As String = "", Optional sFD As String = "") As String
        Dim pWKS As IWorkspace
        Dim pFDS As IFeatureDataset

        Try
            pWKS = CType(pFC, IDataset).Workspace
            pFDS = pFC.FeatureDataset

            sWKSPath = pWKS.PathName
            ' A trailing backslash is ensured so the later concatenation always has exactly one
            ' separator after the workspace path; the ByRef sWKSPath hands this form back to the
            ' caller.
            sWKSPath = IIf(sWKSPath.EndsWith("\"), sWKSPath, sWKSPath + "\")

            If pFDS Is Nothing Then
                sFD = ""
            Else
                ' Any sFD the caller passes is replaced by the class's own feature dataset name,
                ' or an empty string when it has none.
                sFD = pFDS.Name
            End If

            ' Built from the class's dataset name. For workspace X:\w.gdb, dataset D and class L
            ' the result is X:\w.gdb\D\L. On failure the error is logged and Nothing is returned.
            GetFCFullPath = sWKSPath & IIf(sFD = "", "", sFD & "\") & CType(pFC, IDataset).Name

        Catch ex As Exception
            ' After a logged failure nothing is assigned, so the function returns Nothing.
            Write2Log("GetFCFullPath: " & ex.Message, False, -1L, True, "", Nothing)
        End Try
    End Function

    ''' <summary>
    ''' Get (XCellSize + YCellSize) / 2
    ''' </summary>
    ''' <param name="pRaster">A dem file</param>
    ''' <returns>Cell size</returns>
    ''' <remarks></remarks>
    Public Shared Function GetMeanCellSize(pRaster As IRaster) As Double
        Dim pRasterProps As IRasterProps

        Try
            pRasterProps = pRaster
            ' Cell sizes of 10 in X and 30 in Y give 20; a raster that does not expose raster
            ' properties ends in 0.0.
            Return (pRasterProps.MeanCellSize.X + pRasterProps.MeanCellSize.Y) / 2

        Catch ex As Exception
            Return 0.0

        Finally
            pRasterProps = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Create FROM_NODE and TO_NODE if they do not exist, and populate FROM_NODE and TO_NODE
    ''' </summary>
    ''' <param name="pFC">Feature class</param>
    ''' <param name="FromNodeField">FROM_NODE</param>
    ''' <param name="ToNodeField">TO_NODE</param>
    ''' <returns>False if failed</returns>
    ''' <remarks></remarks>
    Public Shared Function MakeSureFromToNodeIsSet(pFC As IFeatureClass, Optional FromNodeField As String = FN_FROM_NODE, Optional ToNodeField As String = FN_TO_NODE) As Boolean
        Dim iID As Integer

        Dim pGeoProc As IGeoProcessor = Nothing
        Dim pGPUti As IGPUtilities2

        Dim pVriantArr As IVariantArray

        Dim bOverwrite As Boolean
        Dim bAddOutputs As Boolean
        Dim bReturnVal As Boolean
        Dim sSQL As String
        Dim sOutFC As String
        Dim bChanged As Boolean

        Try
            pGPUti = New GPUtilitiesClass
            pGeoProc = New GeoProcessorClass
            pVriantArr = New VarArrayClass
            ' The current geoprocessor settings are saved so the Finally block can restore them
            ' whether or not the work succeeds.
            bOverwrite = pGeoProc.OverwriteOutput
            bAddOutputs = pGeoProc.AddOutputsToMap
            pGeoProc.AddOutputsToMap = False
            pGeoProc.OverwriteOutput = True
            pVriantArr = New VarArrayClass
            ' Empty field names fall back to the defaults, so callers passing "" behave like
            ' callers passing nothing.
            If FromNodeField = "" Then FromNodeField = FN_FROM_NODE
            If ToNodeField = "" Then ToNodeField = FN_TO_NODE

            iID = pFC.Fields.FindField(FromNodeField)
            Dim iHECID As Integer = pFC.Fields.FindField(ToNodeField)

            ' A missing node field is added as a nullable LONG, and bChanged records that its
            ' values still need to be filled.
            If iID < 0 Then
                pVriantArr = New VarArrayClass
                pVriantArr.Add(pFC) 'string
                pVriantArr.Add(FromNodeField) ' string
                pVriantArr.Add("LONG") 'string  field_type
                pVriantArr.Add("") 'string  field_precision
                pVriantArr.Add("") 'string  field_scale
                pVriantArr.Add("") 'string  field_length
                pVriantArr.Add("") 'string  field_alias
                pVriantArr.Add("NULLABLE") 'string  field_is_nullable
                pVriantArr.Add("") 'string  field_is_required
                pGeoProc.Execute("AddField_management", pVriantArr, Nothing)
                bChanged = True
            End If

            If iHECID < 0 Then
                pVriantArr = New VarArrayClass
                pVriantArr.Add(pFC) 'string
                pVriantArr.Add(ToNodeField) ' string
                pVriantArr.Add("LONG") 'string  field_type
                pVriantArr.Add("") 'string  field_precision
                pVriantArr.Add("") 'string  field_scale
                pVriantArr.Add("") 'string  field_length
                pVriantArr.Add("") 'string  field_alias
                pVriantArr.Add("NULLABLE") 'string  field_is_nullable
                pVriantArr.Add("") 'string  field_is_required
                pGeoProc.Execute("AddField_management", pVriantArr, Nothing)
                bChanged = True
            End If

            ' When both fields already existed, a temporary layer of rows with a null in either
            ' field is counted; OverwriteOutput was set to True so this layer name can be reused
            ' on later calls.
            If Not bChanged Then
                sSQL = "( " & FromNodeField & " is Null ) or ( " & ToNodeField & " is Null )"
                sOutFC = "FCHASNULL"
                pVriantArr = New VarArrayClass
                pVriantArr.Add(pFC) 'input features
                pVriantArr.Add(sOutFC) ' output layer 
                pVriantArr.Add(sSQL) ' expression
                pGeoProc.Execute("MakeFeatureLayer_management", pVriantArr, Nothing)
                pVriantArr = New VarArrayClass
                pVriantArr.Add(sOutFC)
                ' The count comes back as text; if it does not parse, or any null row exists, the
                ' node values are rebuilt as if fields had been added.
                s = pGeoProc.Execute("GetCount_management", pVriantArr, Nothing).GetOutput(0).GetAsText
                If Not Integer.TryParse(s, i) Then
                    bChanged = True
                Else
                    If i > 0 Then
                        bChanged = True
                    End If
                End If
            End If

            ' Node values are recomputed only when fields were added or nulls were found, so a
            ' fully populated class is left untouched.
            If bChanged Then
                s = ""
                SetFromToNodeDict(pFC, FromNodeField, ToNodeField, s, "0.000000")
            End If
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' The saved settings are restored after both success and failure, unless the
            ' geoprocessor was never created.
            If pGeoProc IsNot Nothing Then
                pGeoProc.AddOutputsToMap = bAddOutputs
                pGeoProc.OverwriteOutput = bOverwrite
            End If
        End Try
    End Function

    Public Shared Function shrinkPolyLine(ByVal pPolyline As IPolyline, ByVal byDist As Double, Optional ByVal opType As Integer = 0) As IPolyline
        Dim pCurve As ICurve
        Dim pCurve2 As ICurve
        Dim pNewpPolyline As IPolyline
        Dim dLen As Double
        Dim dLen1 As Double = 0
        Dim dLen2 As Double

        Try
            pNewpPolyline = New PolylineClass
            dLen = pPolyline.Length
            ' Type 0 trims byDist from both ends, 1 only from the start, 2 only from the end; for
            ' length 100 and byDist 10, type 0 keeps the part from 10 to 90.
            Select Case opType
                Case 0
                    dLen2 = dLen - byDist
                    dLen1 = byDist
                Case 1
                    dLen1 = byDist
                    dLen2 = dLen
                Case 2
                    dLen1 = 0
                    dLen2 = dLen - byDist
            End Select
            ' The False argument makes the two values absolute distances along the line rather
            ' than fractions of its length.
            pPolyline.GetSubcurve(dLen1, dLen2, False, pCurve)

            pNewpPolyline = CType(pCurve, ESRI.ArcGIS.Geometry.IPolyline)

            Return pNewpPolyline
        Catch ex As Exception
            ' On failure the original polyline is returned unchanged, so callers always get a
            ' usable line back.
            Return pPolyline
        End Try

    End Function

    ''' <summary>
    ''' Being a Structure, assigning it copies MaxCnt, MaxSum and Radius, while FCBest still refers
    ''' to the same feature class object.
    ''' </summary>
    Public Structure EFMOPTRun
        Public MaxCnt As Integer
        Public MaxSum As Double
        Public Radius As Double
        Public FCBest As IFeatureClass
    End Structure
End Class
