' Shared helper routines for an ArcGIS desktop extension: filling and selecting WinForms combo
' boxes from geodatabase rows, copying attribute domains between workspaces, deleting folders,
' files and datasets, reshaping polygon rings, extracting raster cells by a multi-ring polygon
' through Spatial Analyst, reading a dataset's Z unit factor, building colors, removing named
' graphic elements from a map and naming map units. populateCombo hands its display text to
' cboSetText, and extractByPolygon relies on getPolygons placing the longest ring first in its
' collection. Most methods catch their own exceptions, write a line through ApConfig.Write2Log and
' return a fallback value instead of throwing.
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Output
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports ESRI.ArcGIS.SystemUI
Imports System.Runtime.InteropServices
Public Class ApFunctions

    ''' <summary>
    ''' Shared string field; populateCombo and cboSetText each declare a local s that hides it, so
    ''' neither touches this field.
    ''' </summary>
    Public Shared s As String

    ''' <summary>
    ''' Reads every row matched by pQF, adds the text of valueField to the combo, optionally records
    ''' text-to-OID pairs in htName2OID, then selects dispText through cboSetText. bReset = False
    ''' appends to the existing items instead of replacing them.
    ''' </summary>
    Public Shared Function populateCombo(ByRef cbobox As ComboBox, ByVal pTable As ITable, ByVal valueField As String, Optional ByVal pQF As IQueryFilter = Nothing, Optional ByVal dispText As String = "", Optional ByVal bAdd As Boolean = False, Optional ByVal bReset As Boolean = True, Optional ByRef htName2OID As Hashtable = Nothing) As Integer
        Dim pCursor As ICursor = Nothing
        Try
            ' A Nothing filter searches the whole table; recycling is False, so each NextRow
            ' returns its own row object.
            pCursor = pTable.Search(pQF, False)
            Dim pRow As IRow = pCursor.NextRow
            Dim fID As Integer = pCursor.Fields.FindField(valueField)
            If bReset Then
                cbobox.Items.Clear()
            End If
            Dim s As String
            Do Until pRow Is Nothing
                ' Concatenating with an empty string turns the field value into text, used both as
                ' the hashtable key and as the combo item.
                s = "" & pRow.Value(fID)
                If htName2OID IsNot Nothing Then
                    Try
                        ' Hashtable.Add throws on a repeated key, so a duplicate value keeps the
                        ' OID of its first row; the warning is logged with the OID and value, and
                        ' the item is still added to the combo below.
                        htName2OID.Add(s, pRow.OID)
                    Catch ex As Exception
                        ApConfig.Write2Log("apFunctions.populateCombo," & ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning") & ", oid=" & pRow.OID & ", " & valueField & "=" & s, False)
                    End Try
                End If
                cbobox.Items.Add(s)
                pRow = pCursor.NextRow
            Loop

            ' The text is matched case-insensitively; with bAdd it is appended when no item
            ' matches.
            If dispText <> "" Then
                Call ApFunctions.cboSetText(cbobox, dispText, False, bAdd)
            End If
        Catch ex As Exception
            ApConfig.Write2Log("ApConfigImpact.populateCombo, " & ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning"))
        Finally
            If pCursor IsNot Nothing Then
                ' The cursor is released in Finally so it is freed even when reading a row fails.
                Marshal.ReleaseComObject(pCursor)
            End If
        End Try
    End Function

    ''' <summary>
    ''' Selects the first item equal to aText after the same optional upper-casing and trimming is
    ''' applied to both sides. Example: items "Alpha", "Beta" and aText "beta" (not case-sensitive)
    ''' become "BETA" = "BETA", so index 1 is selected; "gamma" with bAdd appends "GAMMA" and
    ''' selects it, without bAdd selects index 0.
    ''' </summary>
    Public Shared Function cboSetText(ByRef cbobox As ComboBox, ByVal aText As String, Optional ByVal bCaseSensitive As Boolean = False, Optional ByVal bAdd As Boolean = False, Optional ByVal bTrimSpaces As Boolean = False) As Integer
        '   set the text of a combo
        '   avoid if it fails, then set to combo item 1
        '   If bAdd = true then the text is added to the combo box
        Try

            Dim i As Integer
            Dim bDone As Boolean = False
            Dim s As String

            ' aText itself is rewritten, so text added with bAdd is the upper-cased or trimmed
            ' form, not the caller's original.
            If Not bCaseSensitive Then
                aText = UCase(aText)
            End If
            If bTrimSpaces Then
                aText = Trim(aText)
            End If

            ' Blank or all-space text skips the search and goes straight to the add-or-first-item
            ' fallback.
            If Len(Trim(aText)) > 0 Then
                For i = 0 To cbobox.Items.Count - 1
                    s = cbobox.Items.Item(i)
                    If bTrimSpaces Then
                        s = Trim(s)
                    End If
                    If Not bCaseSensitive Then
                        s = UCase(s)
                    End If
                    If s = aText Then
                        cbobox.SelectedIndex = (i)
                        bDone = True
                        Exit For
                    End If
                Next
            End If

            If Not bDone Then
                If bAdd Then
                    i = cbobox.Items.Add(aText)
                    cbobox.SelectedIndex = i
                Else
                    ' An empty combo with bAdd False is left with no selection.
                    If cbobox.Items.Count > 0 Then
                        cbobox.SelectedIndex = 0
                    End If
                End If

            End If
        Catch ex As Exception
            ApConfig.Write2Log("cboSetText: " & ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning"))
        End Try
    End Function

    ''' <summary>
    ''' Clones each domain of the source workspace and adds it to the target when no domain of that
    ''' name exists there; domains already present by name are left as they are.
    ''' </summary>
    Public Shared Function CopyAllDomains(ByVal fromWorkspace As IWorkspace, ByVal toWorkSpace As IWorkspace) As Boolean
        '  copy domains from one geodatabase to another
        Dim bConverted As Boolean = True
        Try
            Dim fromDomainWS As IWorkspaceDomains = fromWorkspace
            Dim toWSiDomains As IWorkspaceDomains = toWorkSpace
            Dim domainsEnum As IEnumDomain = fromDomainWS.Domains
            Dim fromDomain As IDomain
            If Not domainsEnum Is Nothing Then
                fromDomain = domainsEnum.Next
                Do Until fromDomain Is Nothing
                    ' Need to clone a copy of the domain as the AddDomain method takes ownership of the object
                    fromDomain = CType(CType(fromDomain, ESRI.ArcGIS.esriSystem.IClone).Clone, IDomain)
                    ' DomainByName returning Nothing is taken to mean the name is free in the
                    ' target workspace.
                    If toWSiDomains.DomainByName(fromDomain.Name) Is Nothing Then
                        toWSiDomains.AddDomain(fromDomain)
                    End If
                    fromDomain = domainsEnum.Next
                Loop
            End If
            bConverted = True
        Catch ex As Exception
            ApConfig.Write2Log("ApFunctions.CopyAllDomains, " & ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning"), False)
            bConverted = False
        End Try
        ' True also when the source has no domain enumeration; False after any exception, and
        ' domains added before the failure stay in the target.
        Return bConverted
    End Function

    ''' <summary>
    ''' Deletes the folder with all its contents; any exception gives False and nothing is logged.
    ''' </summary>
    Public Shared Function DeleteFolder(ByVal pathName As String) As Boolean
        Try
            Dim directory As DirectoryInfo = New DirectoryInfo(pathName)
            directory.Delete(True)
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    Public Shared Function DeleteFile(ByVal fileNameFull As String) As Boolean
        ' The FileInfo is built outside the Try, so an exception raised by an invalid path goes to
        ' the caller instead of returning False.
        Dim aFileInfo As FileInfo = New FileInfo(fileNameFull)
        Try
            ' FileInfo.Delete does nothing when the file does not exist, so a missing file still
            ' returns True.
            aFileInfo.Delete()
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Any exception from the dataset's Delete, such as a schema lock, is turned into False without
    ''' logging.
    ''' </summary>
    Public Shared Function DeleteDataset(ByVal dataset As IDataset) As Boolean
        Try
            dataset.Delete()
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Drops trailing vertices from a copy of pPoly until its last vertex meets the first vertex
    ''' (or its buffer when dSearchTol &gt; 0); the original polygon is returned on error or when
    ''' more than nMaxPoints vertices would have to go.
    ''' </summary>
    Public Shared Function removePoints(ByVal pPoly As IPolygon, Optional ByVal nMaxPoints As Integer = 400, Optional ByVal dSearchTol As Double = 0) As IPolygon
        Dim time1 As Long = DateTime.Now.Ticks
        Try
            '   removes last point of a polygon that intersects with 1st point polygon
            '   because 1st and last point of polygon are identical: ESRI requirement
            Dim pArea As IArea = CType(pPoly, IArea)
            ' Working on a clone keeps the caller's polygon intact, which is what makes returning
            ' pPoly a valid fallback.
            Dim pClonePolygon As IPolygon = CType(CType(pPoly, IClone).Clone, IPolygon)
            removePoints = pClonePolygon
            Dim pPtCol As IPointCollection = pClonePolygon
            Dim pPoint1 As IPoint = pPtCol.Point(0)
            Dim pPointLast As IPoint = pPtCol.Point(pPtCol.PointCount - 1)
            ' pTopo is the first point itself, replaced by a circle of radius dSearchTol around it
            ' when a tolerance is given.
            Dim pTopo As ITopologicalOperator = pPoint1
            If dSearchTol > 0 Then
                pTopo = pPoint1
                pTopo = pTopo.Buffer(dSearchTol)
            End If
            ' A zero-dimension intersection is empty when the last vertex lies off the first point
            ' or its buffer; a non-empty result means nothing has to be removed.
            Dim pInter As IPoint = pTopo.Intersect(pPointLast, esriGeometryDimension.esriGeometry0Dimension)

            If pInter.IsEmpty Then
                Dim m As Integer = 0
                ' Trailing points are removed until the last point falls inside the first point,
                ' or inside its buffer when dSearchTol > 0. Going past nMaxPoints writes a log
                ' entry and returns the original polygon.
                Do While pInter.IsEmpty
                    m += 1
                    pPtCol.RemovePoints(pPtCol.PointCount - 1, 1)
                    pPointLast = pPtCol.Point(pPtCol.PointCount - 1)
                    pInter = pTopo.Intersect(pPointLast, esriGeometryDimension.esriGeometry0Dimension)
                    ' The check follows the removal: with nMaxPoints = 400, the 401st removal
                    ' makes m = 401 and the unmodified input is returned.
                    If m > nMaxPoints Then
                        ApConfig.Write2Log("removePoints: limitation of " & nMaxPoints & " point reached.", , time1)
                        Return pPoly
                    End If
                Loop
            End If
        Catch ex As Exception
            ' On failure the original polygon is returned, never the partly trimmed clone.
            removePoints = pPoly
            ApConfig.Write2Log("removePoints: " & ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning"), False)
        Finally
            Try
                ' Timing is written only when the debug level is nonzero; a failure while logging
                ' is ignored.
                If 0 <> ApConfigBasic.ProgDebugLevel Then
                    ApConfig.Write2Log("removePoints finished.", False, time1)
                End If
            Catch ex As Exception
            End Try
        End Try
    End Function

    ''' <summary>
    ''' Keeps only the longest ring of a multi-ring polygon, changing the passed geometry in place,
    ''' since pPoly is the same object as pGeom.
    ''' </summary>
    Public Shared Function polygonCleanUp(ByVal pGeom As IGeometry) As IGeometry
        Dim pPoly As IPolygon
        Try
            pPoly = CType(pGeom, IPolygon)
            Dim pGeomColl As IGeometryCollection = pPoly
            If pGeomColl.GeometryCount > 1 Then
                Dim pRing As IRing
                Dim i As Integer
                ' length is a Long, so ring lengths are compared as rounded whole numbers: for
                ' rings of 120.4, 35.2 and 120.3, length becomes 120 and both rings near 120 are
                ' kept while the 35.2 ring is removed.
                Dim length As Long
                For i = 0 To pGeomColl.GeometryCount - 1
                    pRing = pGeomColl.Geometry(i)
                    If i = 0 Then
                        length = pRing.Length
                    Else
                        If pRing.Length > length Then
                            length = pRing.Length
                        End If
                    End If
                Next
                ' Removing from the last index down keeps the indexes of rings not yet visited
                ' valid.
                For i = pGeomColl.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomColl.Geometry(i)
                    If CLng(pRing.Length) <> length Then
                        pGeomColl.RemoveGeometries(i, 1)
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
        ' If the cast to IPolygon fails, pPoly is still Nothing and Nothing is returned; errors
        ' are swallowed without logging.
        polygonCleanUp = pPoly
    End Function

    ''' <summary>
    ''' Splits a multi-ring polygon into one new polygon per ring, placing the longest ring first
    ''' and the others after it in descending ring index; indexOfMaxPoly receives the longest ring's
    ''' index as text.
    ''' </summary>
    Public Shared Function getPolygons(ByVal pPolygon As IPolygon, ByRef indexOfMaxPoly As String) As Collection
        Dim time1 As Long = DateTime.Now.Ticks
        Dim polygons As New Collection

        Try
            '   dissolves polygons into Polygon Class object, keeps islands
            Dim pRing As IRing
            Dim pGeomColl As IGeometryCollection = pPolygon

            If pGeomColl.GeometryCount > 1 Then
                Dim i As Integer
                Dim length As Long
                For i = 0 To pGeomColl.GeometryCount - 1
                    pRing = pGeomColl.Geometry(i)
                    If i = 0 Then
                        length = pRing.Length
                    Else
                        If pRing.Length > length Then
                            length = pRing.Length
                        End If
                    End If
                Next
                Dim n As Integer
                Dim pNewPtCol As IPointCollection
                Dim pPoly As IPoint
                Dim pNewPoly As IPolygon
                Dim indexOfPoly As Integer

                ' Scanning from the last ring means that among rings whose rounded lengths tie,
                ' the one with the highest index is taken as the longest.
                For i = pGeomColl.GeometryCount - 1 To 0 Step -1
                    pRing = pGeomColl.Geometry(i)
                    If CLng(pRing.Length) = length Then
                        indexOfPoly = i
                        pNewPoly = New ESRI.ArcGIS.Geometry.Polygon
                        pNewPtCol = pNewPoly
                        Dim pPtCol As IPointCollection = pRing
                        For n = 0 To pPtCol.PointCount - 1
                            pPoly = pPtCol.Point(n)
                            pNewPtCol.AddPoint(pPoly)
                        Next
                        ' The collection key is the ring index converted to text, unique because
                        ' ring indexes are distinct.
                        polygons.Add(pNewPoly, indexOfPoly)
                        indexOfMaxPoly = indexOfPoly
                        Exit For
                    End If
                Next
                '   islands
                For i = pGeomColl.GeometryCount - 1 To 0 Step -1
                    ' Each other ring is copied vertex by vertex in its own orientation; the
                    ' callers treat a copy with negative area as an island.
                    pRing = pGeomColl.Geometry(i)
                    If i <> indexOfPoly Then
                        pNewPoly = New ESRI.ArcGIS.Geometry.Polygon
                        pNewPtCol = pNewPoly
                        Dim pPtCol As IPointCollection = pRing
                        For n = 0 To pPtCol.PointCount - 1
                            pPoly = pPtCol.Point(n)
                            pNewPtCol.AddPoint(pPoly)
                        Next
                        polygons.Add(pNewPoly, i)
                    End If
                Next
            Else
                ' A single-ring polygon is returned as the only member, under key "0", without
                ' copying.
                polygons = New Collection
                polygons.Add(pPolygon, 0)
                indexOfMaxPoly = 0
            End If
        Catch ex As Exception
            ' On any error the whole result falls back to the original polygon alone, discarding
            ' rings already split off.
            polygons = New Collection
            polygons.Add(pPolygon, 0)
            indexOfMaxPoly = 0
            ApConfig.Write2Log("ApFunctions.getPolygons: " & ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning"), True, time1)
        End Try
        Return polygons
    End Function


    ''' <summary>
    ''' Extracts the raster cells inside pPolygon; for several rings the outer rings are extracted
    ''' one by one and merged, and island rings are cut out afterwards. The result is Nothing if no
    ''' ring has positive area or an error occurs before the first extraction.
    ''' </summary>
    Public Shared Function extractByPolygon(ByVal pRaster As IGeoDataset, ByVal pPolygon As IPolygon, Optional ByVal nBufferDist As Integer = 6) As IGeoDataset
        ' per distinct islands extract is performed separately per plus polygon
        Dim time1 As Long = DateTime.Now.Ticks
        Dim iPoly As Integer = 0
        Dim i As Integer
        Dim pExtractOp As IExtractionOp
        Dim pNewRaster As IRaster
        Dim pRasterResult As IRaster = Nothing
        Dim pCondOp As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp
        Dim pLogicalOp As ILogicalOp
        Try
            Dim pPolyGons As Collection
            Dim sIndexOfMaxPoly As String
            Dim outIslands As Boolean = False
            pPolyGons = getPolygons(pPolygon, sIndexOfMaxPoly)
            pExtractOp = New RasterExtractionOp
            ' With one ring, one extraction with the cells inside the polygon kept is enough.
            If pPolyGons.Count = 1 Then
                pRasterResult = CType(pExtractOp.Polygon(pRaster, pPolygon, True), IRaster)
            Else
                pLogicalOp = New RasterMathOps
                pCondOp = New ESRI.ArcGIS.SpatialAnalyst.RasterConditionalOp
                ' Only a negative distance is replaced; zero stays zero, so the minimum below
                ' becomes 0.
                If nBufferDist < 0 Then
                    nBufferDist = 5
                End If
                Dim dCellSize As Double = CType(pRaster, IRasterProps).MeanCellSize.X
                i = 0
                Dim dUnionArea As Double = 0
                Dim pArea As IArea
                ' Sums the square root of each positive-area ring after the first (the longest), a
                ' side-length scale for each. Example: areas 2500 and 900 give 50 + 30 = 80,
                ' doubled to 160.
                For Each GeomObject As Object In pPolyGons
                    If i <> 0 Then
                        pPolyGon = CType(GeomObject, IPolygon)
                        pArea = CType(pPolyGon, IArea)
                        If pArea.Area > 0 Then
                            dUnionArea += pArea.Area ^ 0.5
                        End If
                    End If
                    i += 1
                Next
                dUnionArea = dUnionArea * 2
                ' The buffer is at least nBufferDist cells wide: with a cell size of 10 and the
                ' default 6, a sum below 60 is raised to 60.
                If dUnionArea < nBufferDist * dCellSize Then
                    dUnionArea = nBufferDist * dCellSize
                End If
                i = 0
                For Each GeomObject As Object In pPolyGons
                    pPolyGon = CType(GeomObject, IPolygon)
                    i += 1
                    pArea = CType(pPolyGon, IArea)
                    ' Only positive-area rings are extracted here; any other ring is marked as an
                    ' island for the pass below.
                    If pArea.Area > 0 Then
                        pNewRaster = CType(pExtractOp.Polygon(pRaster, pPolyGon, True), IRaster)
                        If pRasterResult Is Nothing Then
                            ' ESRI cannot perform setnull for more than grid right now
                            '  workaround growing zone for islands
                            Dim pNewPolyBuf As IPolygon
                            ' The first outer ring is buffered by the computed distance and
                            ' extracted again, giving a raster with a larger extent than the ring
                            ' itself.
                            pNewPolyBuf = CType(CType(pPolyGon, ITopologicalOperator).Buffer(dUnionArea), IPolygon)
                            Dim pRasterBufDelta As IRaster
                            pRasterBufDelta = CType(pExtractOp.Polygon(pRaster, pNewPolyBuf, True), IRaster)
                            ' Con with two arguments keeps buffered values where the ring's
                            ' extraction is NoData and gives NoData elsewhere, leaving only the
                            ' band between ring and buffer.
                            pNewRaster = CType(pCondOp.Con(pLogicalOp.IsNull(pNewRaster), pRasterBufDelta), IRaster)
                            ' Inverting that band gives the ring's own cell values over the
                            ' buffered extent, with the band itself NoData.
                            pRasterResult = CType(pCondOp.Con(pLogicalOp.IsNull(pNewRaster), pRasterBufDelta), IRaster)
                        Else
                            ' Later outer rings fill only cells that are still NoData in the
                            ' result; cells already set keep their value.
                            pRasterResult = CType(pCondOp.Con(pLogicalOp.IsNull(pRasterResult), pNewRaster, pRasterResult), IRaster)
                        End If
                    Else
                        outIslands = True
                    End If
                Next
                ' Each negative-area ring is extracted and the result keeps its value only where
                ' that island extraction is NoData, so cells inside an island become NoData.
                If outIslands Then
                    For Each GeomObject As Object In pPolyGons
                        pPolyGon = CType(GeomObject, IPolygon)
                        pArea = CType(pPolyGon, IArea)
                        If pArea.Area < 0 Then
                            pNewRaster = CType(pExtractOp.Polygon(pRaster, pPolyGon, True), IRaster)
                            pRasterResult = CType(pCondOp.Con(pLogicalOp.IsNull(pNewRaster), pRasterResult), IRaster)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' i tells how many rings the second loop had reached when the failure happened;
            ' whatever result was built so far is still returned.
            ApConfig.Write2Log("ApFunction.extractByPolygon, i=" & i & ", " & ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning"), True, time1)
        Finally
            ' Spatial Analyst operator objects are released in Finally so they are freed on every
            ' path.
            Marshal.ReleaseComObject(pExtractOp)
            pExtractOp = Nothing
            If Not pLogicalOp Is Nothing Then
                Marshal.ReleaseComObject(pLogicalOp)
            End If
            If Not pCondOp Is Nothing Then
                Marshal.ReleaseComObject(pCondOp)
            End If
        End Try
        Try
            If 0 <> ApConfigBasic.ProgDebugLevel Then
                ApConfig.Write2Log("ApFunctions.extractByPolygon. finished: ", True, time1)
            End If
        Catch ex As Exception
        End Try
        Return pRasterResult
    End Function

    ''' <summary>
    ''' Removes every ring whose vertex-by-vertex copy has negative area, which the code treats as
    ''' islands, from the passed geometry in place and returns how many were removed.
    ''' </summary>
    Public Shared Function PolygonCleanUpInternal(ByRef pPolygon As IGeometry) As Integer
        Dim time1 As Long = DateTime.Now.Ticks
        Dim pNewPoly As IPolygon
        Dim i As Integer
        Dim nPolyCleaned As Integer = 0
        Try
            Dim pGeomColl As IGeometryCollection = pPolygon
            If pGeomColl.GeometryCount > 1 Then
                For i = pGeomColl.GeometryCount - 1 To 0 Step -1
                    Dim pRing As IRing = pGeomColl.Geometry(i)
                    pNewPoly = New ESRI.ArcGIS.Geometry.Polygon
                    Dim pNewPtCol As IPointCollection = pNewPoly
                    Dim pPtCol As IPointCollection = pRing
                    Dim n As Integer
                    Dim pPoly As IPoint
                    For n = 0 To pPtCol.PointCount - 1
                        pPoly = pPtCol.Point(n)
                        pNewPtCol.AddPoint(pPoly)
                    Next
                    ' Area is read from a fresh polygon built from the ring's points, so the
                    ' ring's own orientation decides the sign.
                    If CType(pNewPoly, IArea).Area < 0 Then
                        pGeomColl.RemoveGeometries(i, 1)
                        nPolyCleaned += 1
                    End If
                Next
            End If
        Catch ex As Exception
            ApConfig.Write2Log("PolygonCleaned: " & ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning") & ",  nPolyCleaned=" & nPolyCleaned, True, time1)
        End Try
        Try
            ' Logged on every call, unlike the debug-only timing lines elsewhere; after an error
            ' the count covers only removals made before it, and those stay applied.
            ApConfig.Write2Log("ApFunctions.PolygonCleanUpInternal. finished: nPolyCleaned=" & nPolyCleaned, True, time1)
        Catch ex As Exception
        End Try
        Return nPolyCleaned
    End Function

    ''' <summary>
    ''' Returns through zFactor the conversion factor of the dataset's Z coordinate unit, keeping
    ''' 1.0 when there is no dataset, no spatial reference or no Z unit; sZUnitMsg is filled only
    ''' for the missing Z unit case.
    ''' </summary>
    Public Shared Function GetDatasetZFactor(ByVal pDataset As IGeoDataset, ByRef zFactor As Double, Optional ByRef sZUnitMsg As String = "") As Boolean
        ' get z unit factor of dataset
        Dim time1 As Long = DateTime.Now.Ticks
        Dim pSpatialReference As ISpatialReference
        Dim pLinearUnit As ILinearUnit
        Dim bOk As Boolean = True
        Try
            ' Defaults are set first so every early exit, including an exception, leaves zFactor
            ' at 1.0 and the message empty.
            zFactor = 1.0
            sZUnitMsg = ""
            If Not pDataset Is Nothing Then
                pSpatialReference = pDataset.SpatialReference
                If Not pSpatialReference Is Nothing Then
                    pLinearUnit = pSpatialReference.ZCoordinateUnit
                    If pLinearUnit Is Nothing Then
                        sZUnitMsg = "Z-unit is not set: XY coordinate is used as Z-unit "
                    Else
                        ' ILinearUnit.ConversionFactor is meters per unit, so a Z unit of feet
                        ' gives 0.3048.
                        zFactor = pLinearUnit.ConversionFactor
                    End If
                End If
            End If
            bOk = True
        Catch ex As Exception
            ' False only when an exception occurs; the no-dataset and no-spatial-reference cases
            ' still return True.
            bOk = False
        Finally
            Try
                If 0 <> ApConfigBasic.ProgDebugLevel Then
                    ApConfig.Write2Log("ApFunctions.GetDatasetZFactor: ", True, time1)
                End If
            Catch ex As Exception
            End Try
            pSpatialReference = Nothing
        End Try
        Return bOk
    End Function

    ''' <summary>
    ''' Returns a pure red, green or blue color whose channel value falls from 255 to 0 as iBase
    ''' rises, the channel cycling with iBase mod 3.
    ''' </summary>
    Public Shared Function getAColor(ByVal pUtils As ApUtilsGen, ByVal iBase As Integer) As RgbColor
        '   creates an RGB color with one channel between 0-255
        'iBase is kept within 0-51
        If iBase > 51 Then
            iBase = 51
        End If
        If iBase < 0 Then
            iBase = 0
        End If

        ' 51 * 5 = 255, so the clamp keeps i1 within 0 to 255. Example: iBase 7 gives i1 = 220 and
        ' 7 mod 3 = 1, so green (0, 220, 0); iBase 60 is clamped to 51, giving (0, 0, 0).
        Dim i1 As Integer = 255 - 5 * iBase
        Dim pIRGBColor As IRgbColor


        Select Case iBase Mod 3
            Case 0
                pIRGBColor = pUtils.GetRGBColor(i1, 0, 0)
            Case 1
                pIRGBColor = pUtils.GetRGBColor(0, i1, 0)
            Case 2
                pIRGBColor = pUtils.GetRGBColor(0, 0, i1)
        End Select
        Return CType(pIRGBColor, RgbColor)
    End Function


    ''' <summary>
    ''' Deletes graphic elements of the map whose names equal sName (bExact) or contain it, ignoring
    ''' case, and returns how many were deleted; a Nothing map returns 0.
    ''' </summary>
    Public Shared Function removeElementsByName(ByVal pMap As IMap, ByVal sName As String, ByVal bExact As Boolean) As Integer
        '   delete elements on a Map from pMap
        Dim pGraphicsContainer As IGraphicsContainer
        Dim pElement As IElement
        Dim pElProps As IElementProperties
        Dim nElementsDeleted As Integer
        Try
            sName = UCase(sName)
            If Not pMap Is Nothing Then
                pGraphicsContainer = CType(pMap, IActiveView).GraphicsContainer
                pGraphicsContainer.Reset()
                pElement = pGraphicsContainer.Next
                nElementsDeleted = 0

                Do Until pElement Is Nothing
                    pElProps = CType(pElement, IElementProperties)
                    Dim bFound As Boolean = False
                    If bExact Then
                        If UCase(pElProps.Name) = sName Then
                            bFound = True
                        End If
                    Else
                        ' InStr returns the 1-based position of sName, so any value above 0 means
                        ' the name contains it.
                        If InStr(UCase(pElProps.Name), sName) > 0 Then
                            bFound = True
                        End If
                    End If
                    If bFound Then
                        nElementsDeleted += 1
                        pGraphicsContainer.DeleteElement(pElement)
                        ' After each deletion the enumeration restarts from the first element, so
                        ' matches are deleted one per pass over the container.
                        pGraphicsContainer.Reset()
                    End If
                    pElement = pGraphicsContainer.Next
                Loop
            End If
        Catch ex As Exception
            ApConfig.Write2Log("ApFunctions.removeElementsByName: " & ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning"))
        End Try
        ' After an exception the count of elements deleted before it is returned.
        Return nElementsDeleted
    End Function

    ''' <summary>
    ''' Maps an esriUnits value to a full or abbreviated name; values not listed, such as the newer
    ''' ArcGIS unit types, return an empty string.
    ''' </summary>
    Public Shared Function GetMapUnitsName(ByVal intMapUnits As ESRI.ArcGIS.esriSystem.esriUnits, Optional ByVal bAbbreviated As Boolean = False) As String
        '   obtains the current Map Units
        Dim strOutput As String = ""
        Try
            If Not bAbbreviated Then
                Select Case intMapUnits
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriUnknownUnits
                        strOutput = "UnknownUnits"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriInches
                        strOutput = "Inches"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriPoints
                        strOutput = "Points"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriFeet
                        strOutput = "Feet"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriYards
                        strOutput = "Yards"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriMiles
                        strOutput = "Miles"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriNauticalMiles
                        strOutput = "NauticalMiles"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriMillimeters
                        strOutput = "Millimeters"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriCentimeters
                        strOutput = "Centimeters"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriMeters
                        strOutput = "Meters"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriKilometers
                        strOutput = "Kilometers"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriDecimalDegrees
                        strOutput = "DecimalDegrees"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriDecimeters
                        strOutput = "Decimeters"
                End Select
            Else
                ' Nautical miles and unknown units have no short form here and keep their full
                ' names; esriMeters gives "m".
                Select Case intMapUnits
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriUnknownUnits
                        strOutput = "UnknownUnits"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriInches
                        strOutput = "in"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriPoints
                        strOutput = "points"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriFeet
                        strOutput = "ft"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriYards
                        strOutput = "yd"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriMiles
                        strOutput = "mi"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriNauticalMiles
                        strOutput = "NauticalMiles"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriMillimeters
                        strOutput = "mm"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriCentimeters
                        strOutput = "cm"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriMeters
                        strOutput = "m"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriKilometers
                        strOutput = "km"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriDecimalDegrees
                        strOutput = "dd"
                    Case ESRI.ArcGIS.esriSystem.esriUnits.esriDecimeters
                        strOutput = "dm"
                End Select
            End If
        Catch ex As Exception
            ' An exception yields an empty string, the same as an unlisted unit.
            strOutput = ""
            ApConfig.Write2Log("GetMapUnitsName: " & ApConfigBasic.ShowMsg(ImpactUtilities.ErrorMessage(ex), MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning"))
        End Try
        Return strOutput
    End Function


End Class
