' Builds a Z-aware copy of a line by sampling DEM cell values along it, smooths that elevation
' profile so it does not rise downstream, and writes a feature's attribute values into a named
' sheet of an Excel template saved under a new name. Create3DCurve walks each segment at one-cell
' steps and uses CheckSameCell to drop samples that fall in the same raster cell as a segment
' endpoint. SmoothZCurve reads only vertex Z and XY values, so it can take the polyline
' Create3DCurve returns. ExportData is independent of the geometry methods and relies on
' GetFieldRowColumn to map each field to a worksheet cell.
Imports System.Windows.Forms
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports Microsoft.Office.Interop

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.PRIREFEN.ApUniqueIDMgr

Partial Public Class ApConfigWSHP
    Inherits ApConfig


    ''' <summary>
    ''' Returns True with pZCurve set to a new Z-aware polyline, or False on any exception with the
    ''' error text in strMsg and, if given, a warning in messages. Each Z is the identified cell
    ''' value times the dataset Z factor. A null (non-numeric) cell at a line end falls back to a
    ''' point half a cell inward, and otherwise becomes 0. strMsg keeps only the last null-value
    ''' note, so a non-empty strMsg alongside True means at least one fallback occurred.
    ''' </summary>
    Overloads Shared Function Create3DCurve( _
    ByRef pCurve As ICurve, ByRef pDEMRasterLayer As IRasterLayer, _
    ByRef pZCurve As ICurve, _
    Optional ByRef strMsg As String = "", _
   Optional ByRef messages As ESRI.ArcGIS.Geodatabase.IGPMessages = Nothing) As Boolean
        Dim dDistMax As Double
        Dim pPtFrom As IPoint
        Dim pPtTo As IPoint
        Dim pPoint As IPoint
        Dim pZPoint As IPoint
        Dim pZava As IZAware
        Dim pPtColl As IPointCollection
        Dim strval As String
        Dim pIdentify As IIdentify
        Dim pIdentifyArray As IArray
        Dim pIdObj As IRasterIdentifyObj
        Dim intPt As Short
        Dim bRet As Boolean
        Dim bSameCell As Boolean
        Dim dEnvxmin As Double
        Dim dEnvymin As Double
        Dim dEnvymax As Double
        Dim dEnvxmax As Double
        Dim pRasterDS As IGeoDataset
        Dim pEnv As IEnvelope
        Dim dMultiplier As Double
        Dim Extract As New ExtractParams
        Dim RGBcolor1 As IColor
        Dim RGBcolor2 As IColor
        Dim dcSeg As Double
        Dim dcPoint As Double
        Dim pSegclMain As ISegmentCollection
        Dim pSubCurve As ICurve
        Dim pSubCurve1 As ICurve
        Dim tmppoint As IPoint
        Dim pRasterProps As IRasterProps
        Dim dcellsize As Double
        Dim dcellSizeSave As Double


        Try

            ' Starts at 1.0 and is passed to GetDatasetZFactor below; every Z written in this
            ' method is the raw cell value multiplied by it.
            dMultiplier = 1.0
            strMsg = ""
            dcSeg = 0
            intPt = 0
            pRasterDS = pDEMRasterLayer.Raster
            pEnv = pRasterDS.Extent
            ' xmin and ymax act as the grid origin for the row and column arithmetic in
            ' CheckSameCell.
            pEnv.QueryCoords(dEnvxmin, dEnvymin, dEnvxmax, dEnvymax)

            ''Generate Output ArcGIS Curve3D object
            pPtColl = New ESRI.ArcGIS.Geometry.Polyline
            ' ZAware has to be set before points are added, or the Z values assigned to them are
            ' not kept in the output geometry.
            pZava = pPtColl
            pZava.ZAware = True

            'get cell size
            pRasterProps = pRasterDS

            ' The X cell size alone serves as the sampling step along each segment and as the cell
            ' width and height in CheckSameCell.
            dcellsize = pRasterProps.MeanCellSize.X
            dcellSizeSave = dcellsize
            bRet = Extract.GetDatasetZFactor(pRasterDS, dMultiplier, strMsg)

            pPtFrom = New ESRI.ArcGIS.Geometry.Point
            pPtTo = New ESRI.ArcGIS.Geometry.Point
            pPoint = New ESRI.ArcGIS.Geometry.Point
            pIdentify = pDEMRasterLayer

            'Locate the first point on the upstream end, create point object and get the zvalue and the second, then assign z value onto curve object
            pPtFrom = pCurve.FromPoint
            pPtTo = pCurve.ToPoint

            pSegclMain = pCurve

            'set the river raster band color to green
            RGBcolor1 = ApConfigWork.apProgMgr.pUtils.GetRGBColor(0, 255, 0)
            RGBcolor2 = ApConfigWork.apProgMgr.pUtils.GetRGBColor(0, 0, 255)


            ' Only segment 0 adds its FromPoint, because on a connected path each later segment
            ' starts at the ToPoint the previous iteration already added.
            For dcSeg = 0 To pSegclMain.SegmentCount - 1
                'segment subcurve
                pSubCurve = pSegclMain.Segment(dcSeg)
                dDistMax = pSubCurve.Length
                pPtFrom = pSubCurve.FromPoint
                pPtTo = pSubCurve.ToPoint

                'deal with first vertex
                If dcSeg = 0 Then

                    ' Element 0 of the identify result holds the cell value as MapTip text; any
                    ' non-numeric text is handled as a null elevation.
                    pIdentifyArray = pIdentify.Identify(pPtFrom)

                    If Not pIdentifyArray Is Nothing Then

                        'get raster cell value from raster identify
                        pIdObj = pIdentifyArray.Element(0)
                        strval = pIdObj.MapTip
                        If IsNumeric(strval) Then

                            pPtFrom.Z = CDbl(strval) * dMultiplier
                            pPtColl.AddPoint(pPtFrom, Type.Missing, Type.Missing)
                        Else 'deal with Null value

                            ' The fallback point lies half a cell from the start of the whole
                            ' curve, normally in the next cell downstream; its value is given to
                            ' pPtFrom, which keeps its own XY.
                            pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, dcellsize / 2, False, pPoint)
                            pIdentifyArray = pIdentify.Identify(pPoint)

                            If Not pIdentifyArray Is Nothing Then 'get raster cell value from raster identify
                                pIdObj = pIdentifyArray.Element(0)
                                strval = pIdObj.MapTip

                                If IsNumeric(strval) Then

                                    pPtFrom.Z = CDbl(strval) * dMultiplier
                                    pPtColl.AddPoint(pPtFrom, Type.Missing, Type.Missing)
                                    'assign previous FromPoint on the same segment to null first point
                                    strMsg = "Null elevation value found for the FromPoint. Elevation from the next downstream point was used."
                                Else ' assign z value to 0 if apparently the next downstream vertex also has null value

                                    strMsg = "Null elevation value found for FromPoint. Elevation was set to 0."
                                    pPtFrom.Z = 0
                                    pPtColl.AddPoint(pPtFrom, Type.Missing, Type.Missing)

                                End If

                            End If
                        End If
                    End If


                End If

                'deal with 2nd vertex
                dcPoint = dcellSizeSave / 2
                ' The sample location is the end of the subcurve running from 0 to dcPoint. For a
                ' cell size of 10 and a segment 35 long, samples fall at 5, 15 and 25; the loop
                ' stops at 35, and the segment end is handled after the loop.
                pSubCurve.GetSubcurve(0, dcPoint, False, pSubCurve1)

                'deal with the rest of the vertices
                Do While dcPoint < dDistMax
                    tmppoint = pSubCurve1.ToPoint
                    ' A sample is skipped when it shares a cell with either endpoint of the
                    ' segment, since those endpoints get their own identify and would otherwise
                    ' repeat the same cell value.
                    bSameCell = CheckSameCell(dEnvxmin, dEnvymax, pPtFrom, tmppoint, dcellsize)
                    If bSameCell = False Then
                        tmppoint = pSubCurve1.ToPoint
                        bSameCell = CheckSameCell(dEnvxmin, dEnvymax, pPtTo, tmppoint, dcellsize)
                    End If

                    If bSameCell = False Then
                        pZPoint = New ESRI.ArcGIS.Geometry.Point
                        pZPoint = pSubCurve1.ToPoint
                        ' Interior samples have no inward fallback: a null cell here is written as
                        ' Z 0 and the point is still added.
                        pIdentifyArray = pIdentify.Identify(pZPoint)

                        If Not pIdentifyArray Is Nothing Then 'get raster cell value from raster identify
                            pIdObj = pIdentifyArray.Element(0)


                            strval = pIdObj.MapTip

                            If IsNumeric(strval) Then

                                pZPoint.Z = CDbl(strval) * dMultiplier
                                pPtColl.AddPoint(pZPoint, Type.Missing, Type.Missing)
                            Else 'deal with Null value

                                strMsg = "Null elevation value found along the line. Elevation was set to 0."
                                pZPoint.Z = 0
                                pPtColl.AddPoint(pZPoint, Type.Missing, Type.Missing)

                            End If
                        End If
                    End If
                    dcPoint = dcPoint + dcellSizeSave
                    'get subcurve for next point
                    pSubCurve.GetSubcurve(0, dcPoint, False, pSubCurve1)
                Loop

                ' Every segment's ToPoint is identified and added, which also supplies the
                ' starting vertex for the next segment.
                pIdentifyArray = pIdentify.Identify(pPtTo)


                If Not pIdentifyArray Is Nothing Then 'get raster cell value from raster identify
                    pIdObj = pIdentifyArray.Element(0)
                    strval = pIdObj.MapTip
                    If IsNumeric(strval) Then

                        pPtTo.Z = CDbl(strval) * dMultiplier

                        pPtColl.AddPoint(pPtTo, Type.Missing, Type.Missing)
                    Else
                        ' Only the last segment's end uses the whole curve, sampling half a cell
                        ' before its end, i.e. the next upstream cell.
                        If dcSeg = pSegclMain.SegmentCount - 1 Then 'deal with the end point of the reach with null value
                            pCurve.QueryPoint(esriSegmentExtension.esriNoExtension, pCurve.Length - dcellsize / 2, False, pPoint)
                            pIdentifyArray = pIdentify.Identify(pPoint)
                            If Not pIdentifyArray Is Nothing Then 'get raster cell value from raster identify
                                pIdObj = pIdentifyArray.Element(0)
                                strval = pIdObj.MapTip

                                If IsNumeric(strval) Then

                                    pPtTo.Z = CDbl(strval) * dMultiplier
                                    pPtColl.AddPoint(pPtTo, Type.Missing, Type.Missing)
                                    'assign previous FromPoint on the same segment to null first point
                                    strMsg = "Null elevation value found for ToPoint. Elevation from the next upstream point was used."
                                Else  ' assign z value to 0 if apparently the the next upstream vertex also has null value
                                    strMsg = "Null elevation value found for ToPoint. Elevation was set to 0."
                                    pPtTo.Z = 0
                                    pPtColl.AddPoint(pPtTo, Type.Missing, Type.Missing)

                                End If

                            End If
                        Else 'deal with the Endpoint of a segment with a null value

                            ' For an interior segment end, the query point lies a thousandth of a
                            ' cell before the end of the last subcurve taken from this segment;
                            ' when it has a value, that nearby point itself, not pPtTo, is added.
                            pSubCurve1.QueryPoint(esriSegmentExtension.esriNoExtension, pSubCurve1.Length - dcellsize / 1000, False, pPoint)
                            pIdentifyArray = pIdentify.Identify(pPoint)
                            If Not pIdentifyArray Is Nothing Then 'get raster cell value from raster identify
                                pIdObj = pIdentifyArray.Element(0)
                                strval = pIdObj.MapTip
                                If IsNumeric(strval) Then

                                    pPoint.Z = CDbl(strval) * dMultiplier
                                    pPtColl.AddPoint(pPoint, Type.Missing, Type.Missing)
                                    'assign previous FromPoint on the same segment to null first point
                                    strMsg = "Null elevation value found for segment ToPoint. Elevation from neighboring upstream point was used."
                                Else  'deal with Null value' assign z value to 0 if apparently the the next upstream vertex also has null value
                                    strMsg = "Null elevation value found for segment ToPoint. Elevation was set to 0."
                                    pPtTo.Z = 0
                                    pPtColl.AddPoint(pPtTo, Type.Missing, Type.Missing)

                                End If

                            End If

                        End If
                    End If

                End If


            Next dcSeg

            ' The output holds the endpoints plus one sample per distinct cell crossed, each
            ' carrying its Z.
            pZCurve = pPtColl

            Return True

        Catch ex As Exception
            Create3DCurve = False

            ' intPt stays 0 throughout, so the error description is always copied into strMsg.
            If intPt = 0 Then strMsg = "Create3DCurve error " & Err.Description
            If Not messages Is Nothing Then messages.AddWarning("Create3DCurve error " & Err.ToString)
        End Try

    End Function


    ''' <summary>
    ''' Converts each point to a column = Fix(|x - xmin| / cell) and a row = Fix(|y - ymax| / cell)
    ''' and reports True only when both match. With xmin 100, ymax 500 and cell 10, (123, 487) gives
    ''' column 2, row 1, and (129, 481) gives the same, so True. An exception leaves the function's
    ''' default False.
    ''' </summary>
    Overloads Shared Function CheckSameCell(ByRef dXMin As Double, ByRef dYMax As Double, ByRef pPoint1 As IPoint, ByRef pPoint2 As IPoint, ByRef dCellSize As Double) As Boolean

        Dim iCol1 As Integer
        Dim iRow1 As Integer
        Dim iRow2 As Integer
        Dim iCol2 As Integer

        Try
            iCol1 = Fix(Math.Abs((pPoint1.X - dXMin) / dCellSize))
            iRow1 = Fix(Math.Abs((pPoint1.Y - dYMax) / dCellSize))
            iCol2 = Fix(Math.Abs((pPoint2.X - dXMin) / dCellSize))
            iRow2 = Fix(Math.Abs((pPoint2.Y - dYMax) / dCellSize))
            If iCol1 = iCol2 And iRow1 = iRow2 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception

        End Try

    End Function
    ''' <summary>
    ''' Copies the vertices of pCurve into a new Z-aware polyline, altering Z wherever the next
    ''' vertex is higher than the current one. It scans ahead for the first vertex j lower than the
    ''' current vertex. If none is lower, every later vertex takes the current Z. If one is found,
    ''' the vertices between the current vertex and j are lowered in proportion to planimetric
    ''' distance. The loop then resumes at j. Returns False with the error appended to strMsg on an
    ''' exception.
    ''' </summary>
    Overloads Shared Function SmoothZCurve(ByVal pCurve As ICurve, ByRef pSmoothCurve As ICurve, Optional ByRef strMsg As String = "") As Boolean

        Dim i As Double
        Dim pPtColl As IPointCollection
        Dim pPtNextZava As IZAware
        Dim pFromPartPt As IPoint
        Dim pNextPt As IPoint
        Dim pSmoothPointColl As IPointCollection
        Dim pToPartPt As IPoint
        Dim j As Double
        Dim dDist As Double
        Dim k As Double
        Dim dSmg As dCollection
        Dim dSumDist As Double
        Dim dSmoothedZ As Double
        Dim dPtCount As Double


        Try
            pSmoothPointColl = New ESRI.ArcGIS.Geometry.Polyline
            pPtNextZava = pSmoothPointColl
            pPtNextZava.ZAware = True
            pPtColl = pCurve
            i = 0

            dPtCount = pPtColl.PointCount
            strMsg = ""

            'Go through each vertex
            For i = 0 To dPtCount - 1
                pFromPartPt = pPtColl.Point(i)

                pSmoothPointColl.AddPoint(pFromPartPt, Type.Missing, Type.Missing) 'along the way, create a new ArcGIS Curve object

                'Find the next downstream point whose elevation is larger than the first point
                If i < dPtCount - 1 Then
                    pNextPt = pPtColl.Point(i + 1)

                    ' Equal or falling elevations are copied unchanged; only a rise starts the
                    ' forward scan.
                    If pNextPt.Z > pFromPartPt.Z Then
                        j = i + 2

                        Do While j <= dPtCount - 1
                            pNextPt = pPtColl.Point(j)

                            If pNextPt.Z < pFromPartPt.Z Then
                                Exit Do
                            End If
                            j = j + 1
                        Loop

                        ' The scan leaves pNextPt at the last point read, so this test is still
                        ' true only when the scan reached the end of the line without finding a
                        ' lower vertex.
                        If pNextPt.Z > pFromPartPt.Z Then
                            '***assign elevation of the start point of the high point segment to all intermediate vertices 
                            For k = i + 1 To j - 1
                                pToPartPt = pPtColl.Point(k)
                                pToPartPt.Z = pFromPartPt.Z
                                pSmoothPointColl.AddPoint(pToPartPt, Type.Missing, Type.Missing)
                            Next
                        Else

                            '***smooth the elevations to the end point of the high point segment


                            dSmg = New dCollection
                            dSumDist = 0

                            ' Cumulative XY distance from the current vertex to each intermediate
                            ' vertex k, stored in dSmg under the key Str(k); dSumDist ends as the
                            ' distance to vertex j-1, not to j.
                            For k = i + 1 To j - 1
                                dDist = Math.Sqrt((pPtColl.Point(k).X - pPtColl.Point(k - 1).X) ^ 2 + (pPtColl.Point(k).Y - pPtColl.Point(k - 1).Y) ^ 2)
                                dSumDist = dSumDist + dDist
                                dSmg.Add(dSumDist, Str(k))
                            Next

                            For k = i + 1 To j - 1

                                pToPartPt = pPtColl.Point(k)
                                dDist = dSmg.GetValue(Str(k))
                                If dDist <> 0 Then
                                    ' Linear drop from the current Z toward the Z of vertex j.
                                    ' With a current Z of 10, a j Z of 4 and two intermediate
                                    ' vertices 3 and 6 along, they get 7 and 4. A vertex at
                                    ' distance 0 is left out of the output entirely.
                                    dSmoothedZ = pFromPartPt.Z - (pFromPartPt.Z - pNextPt.Z) / dSumDist * dDist
                                    pToPartPt.Z = dSmoothedZ
                                    pSmoothPointColl.AddPoint(pToPartPt, Type.Missing, Type.Missing)
                                End If
                            Next
                        End If
                        ' Setting i to j-1 makes the For step continue at vertex j, which is then
                        ' added with its own unchanged Z.
                        i = j - 1
                    End If
                End If
            Next

            pSmoothCurve = pSmoothPointColl
            Return True

        Catch ex As Exception
            SmoothZCurve = False
            strMsg = strMsg & " " & vbCrLf & "SmoothZCurve error " & ex.Message
        End Try

    End Function


    ''' <summary>
    ''' Opens the template workbook in a visible Excel, saves it at once as sWorkSheetSaved, and
    ''' fills the named sheet from cApFields. The workspace path and table name go to the MDBPATH
    ''' and TABLENAME fields, and every field with index 0 or more goes to the cell
    ''' GetFieldRowColumn gives it. Errors are reported through exmessage instead of being raised.
    ''' </summary>
    Overloads Shared Sub ExportData(ByRef pFeature As IFeature, _
    ByRef sExcelWorkbook As String, _
    ByRef cApFields As ApFields, _
    ByRef sWorkSheet As String, _
    ByRef sWorkSheetSaved As String, _
    Optional ByRef exmessage As String = "")

        Dim appExcel As Excel.Application
        Dim theBook As Excel.Workbook
        Dim theSheet As Excel.Worksheet
        Dim lRow As Short
        Dim lCol As Short
        Dim WSFound As Short
        Dim i As Short
        Dim pF As ApField
        Dim pDb As IDataset
        Dim folderPath As String
        Dim TableName As String
        Dim sRow2Check As String
        Dim pApField1 As ApField
        Dim target As String
        Dim sTypeName As String

        Try
            pDb = pFeature.Table
            folderPath = pDb.Workspace.PathName
            TableName = pDb.Name


            Try
                ' Failure to create the Excel automation object is treated as Excel being
                ' unavailable, and the method returns with only that message.
                appExcel = New Excel.Application
            Catch ex As Exception
                exmessage = "Microsoft Excel is not installed on the computer."
                Exit Sub
            End Try

            appExcel.Visible = True
            Application.DoEvents()

            theBook = appExcel.Workbooks.Open(sExcelWorkbook)


            'save as the summary excel file
            'rename the saveas file and save to the same GDB folder
            theBook.SaveAs(sWorkSheetSaved, AccessMode:=Excel.XlSaveAsAccessMode.xlNoChange)

            WSFound = 0
            'Check that worksheet sWorksheet exists in the template Excel workbook
            For i = 1 To theBook.Sheets.Count
                theSheet = theBook.Sheets(i)
                ' Sheet names are compared trimmed and case-insensitively; WSFound becomes -1 when
                ' a match is found.
                If Trim(UCase(theSheet.Name)) = Trim(UCase(sWorkSheet)) Then
                    WSFound = -1
                End If
            Next

            If WSFound = 0 Then
                ' This early exit leaves exmessage empty, so the caller learns of the missing
                ' sheet only from the message box.
                MsgBox("Excel worksheet " & sWorkSheet & " not found. The parameters were not exported.", , "Calculate Regression")

                Exit Sub
            End If


            theSheet = theBook.Sheets(sWorkSheet)
            theSheet.Activate()


            'Write values to cells 

            cApFields.GetValues(pFeature)
            pF = cApFields.GetApFieldByTagName("MDBPATH")
            If Not pF Is Nothing Then
                pF.Value = folderPath
                lRow = 0
                lCol = 0
                sTypeName = ""
                GetFieldRowColumn(pF, lRow, lCol, sTypeName)
                ' A row or column of 0 from GetFieldRowColumn means the field has no target cell.
                If lRow <> 0 And lCol <> 0 Then
                    theSheet.Cells(lRow, lCol) = pF.Value

                    ''write the path of the summary excel file to the model folder 

                    theSheet.Cells(lRow - 2, lCol) = sWorkSheetSaved
                End If
            End If

            pF = cApFields.GetApFieldByTagName("TABLENAME")
            If Not pF Is Nothing Then
                pF.Value = TableName
                lRow = 0
                lCol = 0
                sTypeName = ""
                GetFieldRowColumn(pF, lRow, lCol, sTypeName)
                If lRow <> 0 And lCol <> 0 Then
                    ' Prefixing "" turns a Nothing value into an empty cell.
                    theSheet.Cells(lRow, lCol) = "" & pF.Value
                End If
            End If

            'populate 0 for the optional values in the regression table

            For Each pApField1 In cApFields.Values
                target = UCase(pApField1.TagName)
                ' A1 to A5 are set to 0 when non-numeric, so the sheet gets zeros in place of
                ' blanks for these fields.
                If target = "A1" Or target = "A2" Or target = "A3" Or target = "A4" Or target = "A5" Then
                    If IsNumeric(pApField1.Value) = False Then
                        pApField1.Value = 0
                    End If
                End If


            Next

            For Each pApField1 In cApFields.Values
                If pApField1.index >= 0 Then
                    lRow = 0
                    lCol = 0
                    ' The third argument returns the field's number format; when it comes back
                    ' empty, a format is chosen from the value's size.
                    GetFieldRowColumn(pApField1, lRow, lCol, sRow2Check)
                    If sRow2Check = "" Then
                        s = pApField1.Value
                        If IsNumeric(s) = True Then
                            ' Fewer decimals for larger numbers: 56.78912 gets "0.0000" (56.7891),
                            ' 1234.567 gets "0.00" (1234.57), and 250000 gets "0". Negative values
                            ' fall under 100 and get four decimals.
                            If s < 100 Then
                                sRow2Check = "0.0000"
                            Else
                                If s >= 100 And s < 1000 Then
                                    sRow2Check = "0.000"
                                Else
                                    If s >= 1000 And s < 10000 Then
                                        sRow2Check = "0.00"
                                    Else
                                        If s >= 10000 And s < 100000 Then
                                            sRow2Check = "0.0"
                                        Else
                                            sRow2Check = "0"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If


                    If lRow <> 0 And lCol <> 0 Then
                        If IsNumeric(pApField1.Value) = True Then
                            ' Numeric values are written as formatted text; other values are
                            ' written as they are.
                            theSheet.Cells(lRow, lCol) = Format(CDbl(pApField1.Value), sRow2Check)
                        Else
                            theSheet.Cells(lRow, lCol) = pApField1.Value
                        End If

                    End If
                End If

            Next

            Application.DoEvents()

        Catch ex As Exception
            exmessage = ex.Message
        Finally
            ' The Finally block runs after the early exits too, releasing the sheet, workbook and
            ' application COM references; Excel is not closed here, so it stays open and visible
            ' with the saved copy.
            If Not theSheet Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(theSheet)
                theSheet = Nothing
            End If
            If Not theBook Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(theBook)
                theBook = Nothing
            End If
            If Not appExcel Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(appExcel)
                appExcel = Nothing
            End If
            Application.DoEvents()
        End Try

    End Sub


End Class
