' Shared helpers for an ArcGIS desktop tool: filling and selecting WinForms combo boxes from
' geodatabase tables, copying attribute domains between workspaces, deleting folders, files and
' datasets, reshaping multi-ring polygons, extracting raster cells by such a polygon, reading a
' dataset's Z conversion factor, picking colors, removing named map graphics and naming map units.
' The polygon helpers work together: getPolygons splits a polygon into one polygon per ring with
' the longest ring first, and extractByPolygon builds its raster from that split. Most methods
' catch their own exceptions, log through ApConfig.Write2Log and return a fallback value instead
' of throwing. Several pass their start tick count to the log so it can report elapsed time.
Imports System.IO
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports ESRI.PRIREFEN.ApFramework

<CLSCompliant(False)> Public Class ApFunctions

    Public Shared s As String

    ''' <summary>
    ''' Fills the combo box with the text of valueField from each row the filter selects, optionally
    ''' records each value's OID in htName2OID, and finally selects dispText through cboSetText.
    ''' </summary>
    Public Shared Function populateCombo(ByRef cbobox As System.Windows.Forms.ComboBox, _
                                         ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, _
                                         ByVal valueField As String, _
                                         Optional ByVal pQF As IQueryFilter = Nothing, _
                                         Optional ByVal dispText As String = "", _
                                         Optional ByVal bAdd As Boolean = False, _
                                         Optional ByVal bReset As Boolean = True, _
                                         Optional ByRef htName2OID As Hashtable = Nothing) As Integer

        Dim pCursor As ICursor = Nothing
        Try
            '---populate unique ids from the pTable into the combobox---
            pCursor = pTable.Search(pQF, False)
            Dim pRow As IRow = pCursor.NextRow
            ' If the field is not found, FindField gives -1 and the first Value read throws, which
            ' the outer Catch logs, leaving the combo box as it was after the optional clear.
            Dim idxValField As Integer = pCursor.Fields.FindField(valueField)

            ' With bReset False the new values are appended to the existing items.
            If bReset = True Then
                cbobox.Items.Clear()
            End If

            Dim aValue As String
            While Not (pRow Is Nothing)
                aValue = "" & pRow.Value(idxValField)

                ' Hashtable.Add throws on a key already present, so for duplicate values only the
                ' first row's OID is kept and the duplicate is logged, while the combo box still
                ' gets every duplicate item.
                If Not htName2OID Is Nothing Then
                    Try
                        htName2OID.Add(aValue, pRow.OID)
                    Catch ex As Exception
                        ApConfig.Write2Log("apFunctions.populateCombo," & ex.ToString() & ", oid=" & pRow.OID & ", " & valueField & "=" & aValue)
                    End Try
                End If

                cbobox.Items.Add(aValue)
                pRow = pCursor.NextRow
            End While

            ' Matching is case-insensitive and, when bAdd is True, text not already in the list is
            ' added and selected.
            If dispText <> "" Then
                'bacause RIAs do not have unique Value, pick up the first one.
                Call cboSetText(cbobox, dispText, False, bAdd)
            End If

        Catch ex As Exception
            ApConfig.Write2Log("ApConfigLANVANEX.populateCombo, " & ex.ToString(), True)
        Finally
            ' The cursor is released in Finally so the COM object is freed on both the normal and
            ' the failing path.
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Selects the first item equal to aText under the chosen case and trim rules; when nothing
    ''' matches it either adds aText and selects it (bAdd) or falls back to the first item.
    ''' </summary>
    Public Shared Function cboSetText(ByRef cbobox As System.Windows.Forms.ComboBox, _
                                      ByVal aText As String, _
                                      Optional ByVal bCaseSensitive As Boolean = False, _
                                      Optional ByVal bAdd As Boolean = False, _
                                      Optional ByVal bTrimSpaces As Boolean = False) As Integer
        Try
            Dim i As Integer
            Dim bFound As Boolean = False
            Dim sItem As String

            ' Both aText and each item are upper-cased and trimmed the same way before comparing,
            ' so with the defaults "beta" selects an item "Beta".
            If bCaseSensitive = False Then aText = UCase(aText)
            If bTrimSpaces = True Then aText = Trim(aText)
            '---match against all items in combobox---
            If Len(Trim(aText)) > 0 Then
                For i = 0 To cbobox.Items.Count - 1
                    sItem = cbobox.Items(i)
                    If bTrimSpaces = True Then sItem = Trim(sItem)
                    If bCaseSensitive = False Then sItem = UCase(sItem)
                    If sItem = aText Then
                        cbobox.SelectedIndex = i
                        bFound = True
                        Exit For
                    End If
                Next
            End If
            '----Add the item to combobox---
            If bFound = False Then
                If bAdd = True Then
                    i = cbobox.Items.Add(aText)
                    cbobox.SelectedIndex = i
                Else
                    If cbobox.Items.Count > 0 Then
                        cbobox.SelectedIndex = 0
                    End If
                End If
            End If
        Catch ex As Exception
            ApConfig.Write2Log("cboSetText: " + ex.ToString(), True)
        End Try
    End Function

    ''' <summary>
    ''' Copies every attribute domain of fromWorkspace into toWorkSpace, skipping names the target
    ''' already has; returns False after logging if any step throws.
    ''' </summary>
    Public Shared Function CopyAllDomains(ByVal fromWorkspace As IWorkspace, ByVal toWorkSpace As IWorkspace) As Boolean
        CopyAllDomains = True

        Dim pToWorkspaceDomains As IWorkspaceDomains
        Dim pEnumDomain As IEnumDomain
        Dim pDomain As IDomain

        Try
            Dim pFromWorkspaceDomains As IWorkspaceDomains = fromWorkspace
            pToWorkspaceDomains = toWorkSpace
            pEnumDomain = pFromWorkspaceDomains.Domains

            If Not pEnumDomain Is Nothing Then
                pDomain = pEnumDomain.Next
                While Not pDomain Is Nothing
                    ' The domain is cloned so the object handed to the target workspace is a
                    ' separate copy of the source workspace's domain.
                    pDomain = DirectCast(pDomain, IClone).Clone
                    ' A same-named domain in the target is left untouched, even if its definition
                    ' differs.
                    If pToWorkspaceDomains.DomainByName(pDomain.Name) Is Nothing Then
                        pToWorkspaceDomains.AddDomain(pDomain)
                    End If
                    pDomain = pEnumDomain.Next
                End While
            End If
            CopyAllDomains = True
        Catch ex As Exception
            ' Domains added before the failure stay in the target workspace.
            ApConfig.Write2Log("ApFunctions.CopyAllDomains, " + ex.ToString())
            CopyAllDomains = False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the folder and everything under it; any exception, including a folder that does not
    ''' exist, yields False.
    ''' </summary>
    Public Shared Function DeleteFolder(ByVal pathName As String) As Boolean
        Try
            Dim directory As DirectoryInfo = New DirectoryInfo(pathName)
            directory.Delete(True)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Function DeleteFile(ByVal fileNameFull As String) As Boolean
        ' The FileInfo is built outside the Try, so a malformed path throws to the caller;
        ' FileInfo.Delete does not throw for a missing file, so a nonexistent file returns True.
        Dim path As System.IO.FileInfo = New System.IO.FileInfo(fileNameFull)
        Try
            path.Delete()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns False instead of throwing when the dataset cannot be deleted.
    ''' </summary>
    Public Shared Function DeleteDataset(ByVal dataset As ESRI.ArcGIS.Geodatabase.IDataset) As Boolean
        Try
            dataset.Delete()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns a copy of the polygon whose trailing vertices are dropped one by one until the last
    ''' vertex meets the first vertex, or the first vertex buffered by dSearchTol; the input is
    ''' returned unchanged if that takes more than nMaxPoints removals or anything throws.
    ''' </summary>
    Public Shared Function removePoints(ByVal pPoly As IPolygon, _
                                        Optional ByVal nMaxPoints As Int32 = 400, _
                                        Optional ByVal dSearchTol As Double = 0) As IPolygon
        Dim nStart As Long = DateTime.Now.Ticks
        Try
            Dim pArea As IArea = pPoly
            Dim retPoly As IPolygon = DirectCast(pPoly, IClone).Clone

            Dim pPointColl As IPointCollection = retPoly
            Dim pStartPoint As IPoint = pPointColl.Point(0)
            Dim pEndPoint As IPoint = pPointColl.Point(pPointColl.PointCount - 1)

            Dim pTOp As ITopologicalOperator = pStartPoint
            ' With dSearchTol 0 the test is an exact point-on-point intersection; a positive
            ' tolerance turns the first point into a disc so a last vertex within that distance
            ' counts as closing the ring.
            If dSearchTol > 0 Then
                pTOp = pStartPoint
                pTOp = pTOp.Buffer(dSearchTol)
            End If
            Dim pInterSectionPt As IPoint = pTOp.Intersect(pEndPoint, esriGeometryDimension.esriGeometry0Dimension)
            Dim i As Int32
            If pInterSectionPt.IsEmpty = True Then
                i = 0
                ' Each pass removes the current last vertex and tests the new one; removing points
                ' until none remain makes the Point call throw, which returns the original
                ' polygon.
                Do While pInterSectionPt.IsEmpty = True
                    i += 1
                    pPointColl.RemovePoints(pPointColl.PointCount - 1, 1)

                    pEndPoint = pPointColl.Point(pPointColl.PointCount - 1)

                    pInterSectionPt = pTOp.Intersect(pEndPoint, esriGeometryDimension.esriGeometry0Dimension)

                    ' The check runs after the removal, so with the default of 400 the method
                    ' gives up on the 401st removal and discards the partly trimmed copy.
                    If i > nMaxPoints Then
                        ApConfig.Write2Log("removePoints: limitation of " & nMaxPoints & " point reached.", True, nStart)
                        Return pPoly
                    End If
                Loop
            End If
            Return retPoly
        Catch ex As Exception
            ApConfig.Write2Log("removePoints: " + ex.ToString())
            Return pPoly
        Finally
            Try
                If ApConfigBasic.ProgDebugLevel <> 0 Then
                    ApConfig.Write2Log("removePoints finished.", nTime:=nStart)
                End If
            Catch ex As Exception

            End Try
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the rings whose length, rounded to a whole number, equals the longest ring's
    ''' rounded length; single-ring polygons pass through unchanged and exceptions are swallowed.
    ''' </summary>
    Public Shared Function polygonCleanUp(ByVal pGeom As IGeometry) As IGeometry
        Dim pPoly As IPolygon
        Dim pRing As IRing
        Dim i As Integer
        Dim d As Long
        Try
            pPoly = pGeom
            Dim pGeomColl As IGeometryCollection = pPoly
            If pGeomColl.GeometryCount > 1 Then
                ' d is a Long, so each assignment rounds the length; example: rings of 120.4, 80.2
                ' and 120.6 give d = 121, so only the 120.6 ring survives.
                For i = 0 To pGeomColl.GeometryCount - 1
                    pRing = pGeomColl.Geometry(i)

                    If i = 0 Then
                        d = pRing.Length
                    Else
                        If pRing.Length > d Then
                            d = pRing.Length
                        End If
                    End If
                Next

                ' Removal runs from the last index down so deleting a ring does not shift the
                ' indices still to be visited; rings tied at the rounded maximum are all kept.
                For i = pGeomColl.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomColl.Geometry(i)

                    If CLng(pRing.Length) <> d Then
                        pGeomColl.RemoveGeometries(i, 1)
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        Return pPoly
    End Function

    ''' <summary>
    ''' Splits a multi-ring polygon into one new polygon per ring, adding the longest ring first so
    ''' it is item 1 of the 1-based Collection; each item's key is its ring index as text, and
    ''' indexOfMaxPoly receives that index.
    ''' </summary>
    Public Shared Function getPolygons(ByVal pPolygon As IPolygon, _
                                       ByRef indexOfMaxPoly As String) As Collection
        Dim nStart As Long = DateTime.Now.Ticks
        Dim pPolys As Collection = New Collection
        Try
            Dim pRing As IRing
            Dim pGeomColl As IGeometryCollection = pPolygon
            Dim i As Int32
            Dim d As Long

            ' Same rounded-length rule as polygonCleanUp: d holds the longest ring's length
            ' rounded to a whole number.
            If pGeomColl.GeometryCount > 1 Then
                For i = 0 To pGeomColl.GeometryCount - 1
                    pRing = pGeomColl.Geometry(i)
                    If i = 0 Then
                        d = pRing.Length
                    Else
                        If pRing.Length > d Then
                            d = pRing.Length
                        End If
                    End If
                Next

                Dim idxOfMaxPoly As Integer
                ' Scanning from the last ring down, the highest-indexed ring whose rounded length
                ' equals d is taken as the largest when several tie.
                For i = pGeomColl.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomColl.Geometry(i)
                    If CLng(pRing.Length) = d Then
                        idxOfMaxPoly = i
                        Dim newPoly As IPolygon = New Polygon
                        Dim pnewPointColl As IPointCollection = newPoly
                        Dim pPointColl As IPointCollection = pRing
                        Dim j As Int32
                        Dim pPoint As IPoint
                        For j = 0 To pPointColl.PointCount - 1
                            pPoint = pPointColl.Point(j)
                            pnewPointColl.AddPoint(pPoint)
                        Next
                        pPolys.Add(newPoly, idxOfMaxPoly)
                        indexOfMaxPoly = idxOfMaxPoly
                        Exit For
                    End If
                Next

                ' The remaining rings follow in descending index order; each is copied point by
                ' point into a fresh polygon.
                For i = pGeomColl.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomColl.Geometry(i)
                    If i <> idxOfMaxPoly Then
                        Dim newPoly As IPolygon = New Polygon
                        Dim pnewPointColl As IPointCollection = newPoly
                        Dim pPointColl As IPointCollection = pRing
                        Dim j As Int32
                        Dim pPoint As IPoint
                        For j = 0 To pPointColl.PointCount - 1
                            pPoint = pPointColl.Point(j)
                            pnewPointColl.AddPoint(pPoint)
                        Next
                        pPolys.Add(newPoly, i)

                    End If
                Next
            Else
                ' A single-ring polygon, or any failure, returns a collection holding just the
                ' original polygon under key "0".
                pPolys = New Collection
                pPolys.Add(pPolygon, 0)
                indexOfMaxPoly = 0
            End If
        Catch ex As Exception
            pPolys = New Collection
            pPolys.Add(pPolygon, 0)
            indexOfMaxPoly = 0
            ApConfig.Write2Log("ApFunctions.getPolygons: " + ex.ToString(), True, nStart)
        End Try
        Return pPolys
    End Function

    ''' <summary>
    ''' Extracts the raster cells inside a possibly multi-ring polygon; a single ring uses one
    ''' polygon extraction, while several rings are merged piece by piece with Spatial Analyst
    ''' conditional and null tests, and the pieces with negative area are then cut out.
    ''' </summary>
    Public Shared Function extractByPolygon(ByVal pRaster As IGeoDataset, _
                                            ByVal pPolygon As IPolygon, _
                                            Optional ByVal nBufferDist As Int32 = 6) As IGeoDataset
        Dim pNewRaster As IRaster
        Dim pExtOp As IExtractionOp = Nothing
        Dim pLogOp As ILogicalOp = Nothing
        Dim pRasterCondOp As IConditionalOp = Nothing
        Dim i As Int32
        Dim comboExtract As String

        Dim nStart As Long = DateTime.Now.Ticks
        Dim pPolys As Collection
        Dim pPolygon1 As IPolygon
        Dim pGeom As Object
        Dim pSubRaster As IRaster
        Dim pPolygon2 As IPolygon
        Dim dCellSize As Double
        Dim pNewRaster1 As IRaster
        Dim pArea As IArea
        Dim dBufferDistS As Double = 0
        Dim bNegativeAreaPolyAvailable As Boolean
        Try
            bNegativeAreaPolyAvailable = False
            pPolys = getPolygons(pPolygon, comboExtract)
            pExtOp = New RasterExtractionOp

            ' getPolygons returns one item only for a single-ring polygon or after its own
            ' failure, and both cases extract by the whole polygon.
            If pPolys.Count = 1 Then
                pNewRaster = pExtOp.Polygon(pRaster, pPolygon, True)
            Else
                pLogOp = New RasterMathOps
                pRasterCondOp = New RasterConditionalOp

                ' A negative nBufferDist is replaced by 5 cells.
                If nBufferDist < 0 Then nBufferDist = 5

                dCellSize = CType(pRaster, IRasterProps).MeanCellSize().X

                i = 0
                ' The first item is the longest ring, so the sum of square roots of area covers
                ' only the other pieces with positive area.
                For Each pGeom In pPolys
                    If i <> 0 Then
                        pPolygon1 = pGeom
                        pArea = pPolygon1
                        If pArea.Area > 0 Then
                            dBufferDistS = dBufferDistS + Math.Pow(pArea.Area, 0.5)
                        End If
                    End If
                    i += 1
                Next

                dBufferDistS = dBufferDistS * 2

                ' Example: cell size 10, default 6 cells, other pieces of area 100 and 400 give 2
                ' × (10 + 20) = 60, equal to the 60 floor; pieces of area 4 give 4, which is
                ' raised to 60.
                If dBufferDistS < (nBufferDist * dCellSize) Then
                    dBufferDistS = nBufferDist * dCellSize
                End If

                i = 0
                ' Pieces with zero or negative area are not merged here; a negative one is flagged
                ' for the cut-out pass below.
                For Each pGeom In pPolys
                    pPolygon1 = pGeom
                    i += 1
                    pArea = pPolygon1
                    If pArea.Area > 0 Then
                        pSubRaster = pExtOp.Polygon(pRaster, pPolygon1, True)
                        ' The first positive piece seeds pNewRaster from a buffered extraction and
                        ' two Con steps that keep buffered-extraction values where the inner
                        ' results are NoData.
                        If pNewRaster Is Nothing Then
                            pPolygon2 = CType(pPolygon1, ITopologicalOperator).Buffer(dBufferDistS)
                            pNewRaster1 = pExtOp.Polygon(pRaster, pPolygon2, True)
                            pSubRaster = pRasterCondOp.Con(pLogOp.IsNull(pSubRaster), pNewRaster1)
                            pNewRaster = pRasterCondOp.Con(pLogOp.IsNull(pSubRaster), pNewRaster1)
                        Else
                            ' Later pieces only fill cells that are still NoData, so where pieces
                            ' overlap the earlier piece's values win.
                            pNewRaster = pRasterCondOp.Con(pLogOp.IsNull(pNewRaster), pSubRaster, pNewRaster)
                        End If
                    Else
                        bNegativeAreaPolyAvailable = True
                    End If
                Next

                If bNegativeAreaPolyAvailable Then
                    For Each pGeom In pPolys
                        pPolygon1 = pGeom
                        pArea = pPolygon1
                        If pArea.Area < 0 Then
                            pSubRaster = pExtOp.Polygon(pRaster, pPolygon1, True)
                            ' Con without a false raster gives NoData wherever the condition
                            ' fails, so cells covered by the negative piece's extraction become
                            ' NoData in the result.
                            pNewRaster = pRasterCondOp.Con(pLogOp.IsNull(pSubRaster), pNewRaster)
                        End If
                    Next
                End If

            End If

        Catch ex As Exception
            ApConfig.Write2Log("ApFunction.extractByPolygon, i=" & i & ", " & ex.ToString(), True, nStart)

        Finally
            ' The extraction, math and conditional operators are released whether or not the
            ' extraction succeeded.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(pExtOp)
            pExtOp = Nothing

            If Not pLogOp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pLogOp)
            End If
            If Not pRasterCondOp Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pRasterCondOp)
            End If
        End Try

        Try
            If ApConfigBasic.ProgDebugLevel <> 0 Then
                ApConfig.Write2Log("ApFunctions.extractByPolygon. finished: ", True, nStart)
            End If
        Catch ex As Exception

        End Try

        ' After a logged failure this is whatever raster was built so far, possibly Nothing.
        Return pNewRaster
    End Function

    ''' <summary>
    ''' Removes in place every ring whose copy as a standalone polygon has negative area, and
    ''' returns how many were removed; single-ring geometries are not checked.
    ''' </summary>
    Public Shared Function PolygonCleanUpInternal(ByRef pPolygon As IGeometry) As Int32
        Dim nStart As Long = DateTime.Now.Ticks
        Dim pTempPoly As IPolygon
        Dim nPolyCleaned As Int32 = 0
        Dim i As Int32
        Try
            Dim pGeomColl As IGeometryCollection = pPolygon
            If pGeomColl.GeometryCount > 1 Then
                ' Walking from the last ring down keeps the remaining indices valid after
                ' RemoveGeometries.
                For i = pGeomColl.GeometryCount - 1 To 0 Step -1
                    Dim pRing As IRing = pGeomColl.Geometry(i)
                    pTempPoly = New Polygon
                    Dim pnewPointColl As IPointCollection = pTempPoly
                    Dim pPointColl As IPointCollection = pRing
                    Dim j As Int32
                    Dim pPoint As IPoint
                    For j = 0 To pPointColl.PointCount - 1
                        pPoint = pPointColl.Point(j)
                        pnewPointColl.AddPoint(pPoint)
                    Next
                    Dim pArea As IArea = pTempPoly
                    ' Each ring is rebuilt as its own polygon only so its signed area can be read
                    ' through IArea.
                    If pArea.Area < 0 Then
                        pGeomColl.RemoveGeometries(i, 1)
                        nPolyCleaned += 1
                    End If
                Next
            End If
        Catch ex As Exception
            ApConfig.Write2Log("PolygonCleaned: " & ex.ToString() & ",  nPolyCleaned=" & nPolyCleaned, True, nStart)
        End Try
        Try
            ' The finish message is logged on every call, with the count so far even after a
            ' failure.
            ApConfig.Write2Log("ApFunctions.PolygonCleanUpInternal. finished: nPolyCleaned=" & nPolyCleaned, True, nStart)
        Catch ex As Exception

        End Try
        Return nPolyCleaned
    End Function

    ''' <summary>
    ''' Reports through zFactor the conversion factor of the dataset's Z unit, or 1 when there is no
    ''' dataset, spatial reference or Z unit; returns False only if reading them throws.
    ''' </summary>
    Public Shared Function GetDatasetZFactor(ByVal pDataset As IGeoDataset, _
                                             ByRef zFactor As Double, _
                                             Optional ByVal sZUnitMsg As String = "") As Boolean
        Dim nStart As Long = System.DateTime.Now.Ticks
        GetDatasetZFactor = True
        Dim pSpRef As ESRI.ArcGIS.Geometry.ISpatialReference
        Try
            ' The default of 1 treats Z values as being in the same units as XY.
            zFactor = 1
            sZUnitMsg = ""
            If Not pDataset Is Nothing Then
                pSpRef = pDataset.SpatialReference
                If Not pSpRef Is Nothing Then
                    Dim pZUnit As ESRI.ArcGIS.Geometry.ILinearUnit = pSpRef.ZCoordinateUnit
                    If pZUnit Is Nothing Then
                        sZUnitMsg = "Z-unit is not set: XY coordinate is used as Z-unit "
                    Else
                        zFactor = pZUnit.ConversionFactor
                    End If
                End If
            End If
            GetDatasetZFactor = True
        Catch ex As Exception
            GetDatasetZFactor = False
        Finally
            Try
                If ApConfigBasic.ProgDebugLevel = 1 Then
                    ApConfig.Write2Log("ApFunctions.GetDatasetZFactor: ", True, nStart)
                End If
            Catch ex As Exception

            End Try
            pSpRef = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Picks a pure red, green or blue shade from iBase clamped to 0..51: intensity is 255 − 5 ×
    ''' iBase and iBase Mod 3 chooses the channel, so 4 gives (0, 235, 0) and 51 gives (0, 0, 0).
    ''' </summary>
    Public Shared Function getAColor(ByVal pUtils As ApUtilsGen, ByVal iBase As Integer) As RgbColor
        If iBase > 51 Then iBase = 51
        If iBase < 0 Then iBase = 0
        Dim j As Integer = 255 - 5 * iBase
        Dim pRGBColor As IRgbColor
        Select Case iBase Mod 3
            Case 0
                pRGBColor = pUtils.GetRGBColor(j, 0, 0)
            Case 1
                pRGBColor = pUtils.GetRGBColor(0, j, 0)
            Case 2
                pRGBColor = pUtils.GetRGBColor(0, 0, j)
        End Select
        Return pRGBColor
    End Function

    ''' <summary>
    ''' Deletes map graphics whose name matches sName case-insensitively, either exactly or as a
    ''' substring, and returns how many were deleted.
    ''' </summary>
    Public Shared Function removeElementsByName(ByVal pMap As ESRI.ArcGIS.Carto.IMap, _
                                                ByVal sName As String, _
                                                ByVal bExact As Boolean) As Integer
        Dim nFound As Integer
        Try
            ' Both sides are upper-cased, so "Label" and "LABEL" match either way.
            sName = UCase(sName)
            If Not pMap Is Nothing Then
                Dim pActiveView As IActiveView = pMap
                Dim pGraphicsContainer As IGraphicsContainer = pActiveView.GraphicsContainer
                pGraphicsContainer.Reset()
                Dim pElement As IElement = pGraphicsContainer.Next

                Dim pEleProperty As IElementProperties
                Dim bFound As Boolean

                nFound = 0
                Do Until pElement Is Nothing
                    pEleProperty = pElement
                    bFound = False
                    If bExact Then
                        If UCase(pEleProperty.Name) = sName Then
                            bFound = True
                        End If
                    Else
                        If InStr(UCase(pEleProperty.Name), sName) > 0 Then
                            bFound = True
                        End If
                    End If
                    If bFound Then
                        nFound = nFound + 1
                        pGraphicsContainer.DeleteElement(pElement)
                        ' After a deletion the enumeration restarts from the first element instead
                        ' of continuing past a changed container; earlier non-matching elements
                        ' are simply checked again.
                        pGraphicsContainer.Reset()
                    End If
                    pElement = pGraphicsContainer.Next
                Loop

            End If
        Catch ex As Exception
            ApConfig.Write2Log("ApFunctions.removeElementsByName: " & ex.ToString(), True)
        End Try
        ' On an exception the count of elements deleted before it is still returned.
        removeElementsByName = nFound
    End Function

    ''' <summary>
    ''' Maps an esriUnits value to a full or abbreviated name; units not listed give an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetMapUnitsName(ByVal intMapUnits As esriUnits, Optional ByVal bAbbreviated As Boolean = False) As String
        Dim sUnitsName As String = ""
        Try
            If bAbbreviated = False Then
                Select Case intMapUnits
                    Case esriUnits.esriUnknownUnits
                        sUnitsName = "UnknownUnits"
                    Case esriUnits.esriInches
                        sUnitsName = "Inches"
                    Case esriUnits.esriPoints
                        sUnitsName = "Points"
                    Case esriUnits.esriFeet
                        sUnitsName = "Feet"
                    Case esriUnits.esriYards
                        sUnitsName = "Yards"
                    Case esriUnits.esriMiles
                        sUnitsName = "Miles"
                    Case esriUnits.esriNauticalMiles
                        sUnitsName = "NauticalMiles"
                    Case esriUnits.esriMillimeters
                        sUnitsName = "Millimeters"
                    Case esriUnits.esriCentimeters
                        sUnitsName = "Centimeters"
                    Case esriUnits.esriMeters
                        sUnitsName = "Meters"
                    Case esriUnits.esriKilometers
                        sUnitsName = "Kilometers"
                    Case esriUnits.esriDecimalDegrees
                        sUnitsName = "DecimalDegrees"
                    Case esriUnits.esriDecimeters
                        sUnitsName = "Decimeters"
                End Select
            Else
                ' In abbreviated form unknown units and nautical miles keep their long names.
                Select Case intMapUnits
                    Case esriUnits.esriUnknownUnits
                        sUnitsName = "UnknownUnits"
                    Case esriUnits.esriInches
                        sUnitsName = "in"
                    Case esriUnits.esriPoints
                        sUnitsName = "points"
                    Case esriUnits.esriFeet
                        sUnitsName = "ft"
                    Case esriUnits.esriYards
                        sUnitsName = "yd"
                    Case esriUnits.esriMiles
                        sUnitsName = "mi"
                    Case esriUnits.esriNauticalMiles
                        sUnitsName = "NauticalMiles"
                    Case esriUnits.esriMillimeters
                        sUnitsName = "mm"
                    Case esriUnits.esriCentimeters
                        sUnitsName = "cm"
                    Case esriUnits.esriMeters
                        sUnitsName = "m"
                    Case esriUnits.esriKilometers
                        sUnitsName = "km"
                    Case esriUnits.esriDecimalDegrees
                        sUnitsName = "dd"
                    Case esriUnits.esriDecimeters
                        sUnitsName = "dm"
                End Select
            End If
        Catch ex As Exception
            sUnitsName = ""
            ApConfig.Write2Log("GetMapUnitsName: " & ex.ToString(), True)
        End Try
        Return sUnitsName
    End Function

End Class
