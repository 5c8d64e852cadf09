' Builds raster masks and looks up ArcMap layers and table values for the ApConfigWSHP class.
' extractByPolygon gets a list of polygons for the input shape from the program manager's
' GetPolygons, turns each one into a grid, and merges the grids with Spatial Analyst conditional
' operations into one raster. That raster holds the input raster's values inside the shape. If
' that path raises an error, it grids a cleaned-up copy of the whole polygon instead. FindLayers
' and FindApLayersDataMgr collect form settings and pass an ApLayers set to ApConfig.FindApLayers.
' The two Fill methods copy one field of a table into a VB Collection, with optional value
' substitution.
Imports System.Windows.Forms
Imports libStreamstatsDB.streamstats
Imports ESRI.PRIREFEN.WshpTools.ApUtilities.ApDataMgrUtils
Imports System.Xml
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster


Partial Public Class ApConfigWSHP
    Inherits ApConfig
    ''' <summary>
    ''' pWksTmp, when given, becomes the output workspace of the extraction op, and in the
    ''' multi-polygon path also of the logical and conditional ops. nBufferDist is a number of
    ''' cells. If GetPolygons returns an empty list, no loop runs and the result is Nothing.
    ''' </summary>
    Public Shared Function extractByPolygon(ByVal pRaster As IGeoDataset, _
         ByVal pPolygon As IPolygon, Optional ByVal nBufferDist As Short = 6, _
         Optional ByVal ThresholdPCT As Double = 0, Optional ByRef pWksTmp As IWorkspace = Nothing) As IGeoDataset

        On Error GoTo L0
        Dim sDistUnit As String
        Dim sOutMsg As String
        Dim pListOfPolygons As dCollection
        pListOfPolygons = apProgMgr.pUtils.GetPolygons(pPolygon, sDistUnit, ThresholdPCT)
        Dim i As Short
        Dim dBufferDist As Double
        Dim Area As IArea
        Dim pCondOp As IConditionalOp
        Dim pExtractionOp As IExtractionOp
        Dim pRasterAnalysisEnvironment As IRasterAnalysisEnvironment
        Dim pLogicOp As ILogicalOp
        Dim pPolyTmp As IPolygon
        Dim pPolyBuf As IPolygon
        Dim pPolyClean As IPolygon
        Dim pRasterProperty As IRasterProps
        Dim pRasterMask As IRaster
        Dim pPolyGrid As IRaster
        Dim pRaster2 As IRaster
        Dim pTopologicalOperator As ITopologicalOperator

        Dim oVal As Object

        ' The extraction op is the fallback for every gridding step: when ConvertGeometryToGrid
        ' yields nothing, Polygon with True keeps the raster cells inside the shape.
        pExtractionOp = New RasterExtractionOp
        If Not pWksTmp Is Nothing Then
            pRasterAnalysisEnvironment = pExtractionOp
            pRasterAnalysisEnvironment.OutWorkspace = pWksTmp
        End If

        '20060221 Adjust input polygon to fit grid
        If pListOfPolygons.Count = 1 Then
            For Each oVal In pListOfPolygons
                pPolyTmp = oVal
                '11/17 Change back to method I, bypass toposnnap when input feature is poylgon geometry
                On Error Resume Next
                ' Errors are swallowed here, so a failed conversion leaves the grid Nothing and
                ' the extraction fallback runs. Without pWksTmp the analysis environment is
                ' Nothing, so reading its workspace raises and the fallback is used.
                pRasterMask = RasterHelper.ConvertGeometryToGrid(pRasterAnalysisEnvironment.OutWorkspace.PathName, _
                            CType(pPolyTmp, IGeometry), sOutMsg, pRasterAnalysisEnvironment.OutWorkspace.PathName)
                On Error GoTo L0
                If pRasterMask Is Nothing Then
                    pRasterMask = pExtractionOp.Polygon(pRaster, pPolyTmp, True)
                Else
                    pCondOp = New RasterConditionalOp
                    ' Con with no false raster copies pRaster's value wherever the converted grid
                    ' is non-zero and leaves NoData elsewhere, so the polygon grid acts as a mask.
                    pRasterMask = pCondOp.Con(pRasterMask, pRaster)
                End If
                Exit For
            Next
        Else
            ' bAnyZero marks that some polygon had an area that is not positive. Only
            ' negative-area polygons are handled later; a zero-area one passes neither test and is
            ' dropped.
            Dim bAnyZero As Boolean = False
            Dim nTotalPixels As Double

            pLogicOp = New RasterMathOps
            pCondOp = New RasterConditionalOp

            If Not pWksTmp Is Nothing Then
                pRasterAnalysisEnvironment = pLogicOp
                pRasterAnalysisEnvironment.OutWorkspace = pWksTmp
                pRasterAnalysisEnvironment = pCondOp
                pRasterAnalysisEnvironment.OutWorkspace = pWksTmp
            End If
            If nBufferDist < 0 Then nBufferDist = 5
            pRasterProperty = pRaster
            ' dBufferDist is the mean cell width, so nBufferDist * dBufferDist below is a floor of
            ' that many cells. A negative nBufferDist was reset to 5 just above.
            dBufferDist = pRasterProperty.MeanCellSize.X

            'Do it twice first round to determine the buffer distance 

            i = 0
            ' The first pass skips the first polygon and sums the square roots of the positive
            ' areas of the rest. Doubling that sum gives the buffer distance; nTotalPixels holds a
            ' distance, not a count. Example: cell width 30, nBufferDist 6, and later areas of 900
            ' and 400 give (30 + 20) * 2 = 100. That is below the floor of 180, so the buffer is
            ' 180.
            For Each oVal In pListOfPolygons
                If i <> 0 Then
                    pPolyTmp = oVal
                    Area = pPolyTmp
                    If Area.Area > 0 Then nTotalPixels = nTotalPixels + Math.Pow(Area.Area, 0.5)
                End If
                i = i + 1
            Next
            nTotalPixels = nTotalPixels * 2
            If nTotalPixels < nBufferDist * dBufferDist Then nTotalPixels = nBufferDist * dBufferDist
            i = 0
            ' The second pass grids each positive-area polygon. The first one builds the mask from
            ' its buffered grid; each later one only fills cells that are still NoData, so where
            ' polygons overlap the earlier value wins.
            For Each oVal In pListOfPolygons
                pPolyTmp = oVal
                Area = pPolyTmp       ' need to polygon snap
                i = i + 1
                If Area.Area > 0 Then
                    On Error Resume Next
                    pPolyGrid = RasterHelper.ConvertGeometryToGrid(pRasterAnalysisEnvironment.OutWorkspace.PathName, _
                                CType(pPolyTmp, IGeometry), sOutMsg, pRasterAnalysisEnvironment.OutWorkspace.PathName)
                    On Error GoTo L0
                    If pPolyGrid Is Nothing Then
                        pPolyGrid = pExtractionOp.Polygon(pRaster, pPolyTmp, True)
                    Else
                        pCondOp = New RasterConditionalOp
                        pPolyGrid = pCondOp.Con(pPolyGrid, pRaster)
                    End If
                    If pRasterMask Is Nothing Then
                        pTopologicalOperator = pPolyTmp
                        ' Only the first positive-area polygon is buffered, by the distance from
                        ' the first pass.
                        pPolyBuf = pTopologicalOperator.Buffer(nTotalPixels)

                        On Error Resume Next
                        pRaster2 = RasterHelper.ConvertGeometryToGrid(pRasterAnalysisEnvironment.OutWorkspace.PathName, _
                                    CType(pPolyBuf, IGeometry), sOutMsg, pRasterAnalysisEnvironment.OutWorkspace.PathName)
                        On Error GoTo L0
                        If pRaster2 Is Nothing Then
                            pRaster2 = pExtractionOp.Polygon(pRaster, pPolyBuf, True)
                        Else
                            pCondOp = New RasterConditionalOp
                            pRaster2 = pCondOp.Con(pRaster2, pRaster)
                        End If
                        ' These two Con calls flip NoData twice. After the first, cells inside the
                        ' polygon are NoData and the buffer ring holds pRaster2. After the second,
                        ' cells inside the polygon take pRaster2's value and every other cell is
                        ' NoData.
                        pPolyGrid = pCondOp.Con(pLogicOp.IsNull(pPolyGrid), pRaster2)
                        pRasterMask = pCondOp.Con(pLogicOp.IsNull(pPolyGrid), pRaster2)
                    Else
                        ' A cell that is NoData in the mask takes this polygon's grid value; any
                        ' other cell keeps its mask value.
                        pRasterMask = pCondOp.Con(pLogicOp.IsNull(pRasterMask), pPolyGrid, pRasterMask)
                    End If
                Else
                    bAnyZero = True
                End If
            Next
            If bAnyZero Then
                For Each oVal In pListOfPolygons
                    pPolyTmp = oVal
                    Area = pPolyTmp
                    If Area.Area < 0 Then
                        On Error Resume Next
                        pPolyGrid = RasterHelper.ConvertGeometryToGrid(pRasterAnalysisEnvironment.OutWorkspace.PathName, _
                                    CType(pPolyTmp, IGeometry), sOutMsg, pRasterAnalysisEnvironment.OutWorkspace.PathName)
                        On Error GoTo L0
                        If pPolyGrid Is Nothing Then
                            pPolyGrid = pExtractionOp.Polygon(pRaster, pPolyTmp, True)
                        Else
                            pCondOp = New RasterConditionalOp
                            pPolyGrid = pCondOp.Con(pPolyGrid, pRaster)
                        End If
                        ' Where the negative-area polygon's grid is NoData, the mask value is
                        ' kept. Where that grid has a value, no false raster is given, so the cell
                        ' becomes NoData.
                        pRasterMask = pCondOp.Con(pLogicOp.IsNull(pPolyGrid), pRasterMask)
                    End If
                Next
            End If
        End If
        extractByPolygon = pRasterMask
        Exit Function
' Reached from any error raised while GoTo L0 is active, including one in GetPolygons. It ignores
' the polygon list and grids the whole polygon after PolygonCleanUp, with every error suppressed.
L0:
        On Error Resume Next
        ' 20080512 Erosion move to here so that the generic one work for both peicewise and whole grid
        pPolyClean = apProgMgr.pUtils.PolygonCleanUp(pPolygon)
        pRasterMask = RasterHelper.ConvertGeometryToGrid(pRasterAnalysisEnvironment.OutWorkspace.PathName, _
                    CType(pPolyClean, IGeometry), sOutMsg, pRasterAnalysisEnvironment.OutWorkspace.PathName)
        If pRasterMask Is Nothing Then
            pRasterMask = pExtractionOp.Polygon(pRaster, pPolyClean, True)
        Else
            pCondOp = New RasterConditionalOp
            pRasterMask = pCondOp.Con(pRasterMask, pRaster)
        End If

        extractByPolygon = pRasterMask
    End Function
    ''' <summary>
    ''' Shared help file name; FindLayers joins it to the executable path.
    ''' </summary>
    Public Shared Property helpFileName() As String
        Get
            Return mHelpFileName
        End Get
        Set(ByVal value As String)
            mHelpFileName = value
        End Set
    End Property
    ''' <summary>
    ''' Runs FindApLayers against the node named in the config file beside the executable and
    ''' returns its choice code. Any exception returns 2 and puts a tagged message in sMsg.
    ''' iUseCustForm is fixed at 0, so no form object is passed.
    ''' </summary>
    Public Shared Function FindLayers(ByRef cApLayers As ApLayers, ByVal sHelpTopic As String, ByRef sMsg As String) As Integer
        Dim StartTime As Long = DateTime.Now.Ticks
        Dim iChoice As Integer = 0
        Dim iUseCustForm As Integer = 0

        Try
            Dim pApProgMgr As ApProgworkMgr
            pApProgMgr = apProgMgr
            Dim sTitle As String = "Data Management."
            Dim sHelpFileName As String = getExePath & helpFileName
            Dim iVerify As Integer = 1
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinInputWidth As Integer = 100
            Dim iMinLabelWidth As Integer = 100
            Dim dChar2Width As Double = 0.85
            Dim iMaxColumnWidth As Integer = 1
            Dim oApForm As ApForm = Nothing
            Dim sNodeName As String = ApConfig.ConfigNodeName(getExePath & ConfigFileName)
            If iUseCustForm = 0 Then
                oApForm = Nothing
            Else
                oApForm = New ApUserForm
                If iUseCustForm = 1 Then iMaxColumnWidth = 1 Else iMaxColumnWidth = 0
            End If
            iChoice = FindApLayers(cApLayers, _
                                   sNodeName, _
                                   sMsg, sTitle, sHelpFileName, sHelpTopic, iVerify, iUseCustForm, _
                                   nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iMaxColumnWidth, _
                                   oApForm, 1)
        Catch ex As Exception
            iChoice = 2 '' failed
            sMsg = "FindLayers,-192 " & ex.Message
        End Try
        Return iChoice
    End Function
    ''' <summary>
    ''' Loads an ApLayers set from the node through the program manager and sets ForInput and
    ''' AllowNull on each layer. It then returns ApConfig.FindApLayers' result for that set. An
    ''' empty or missing set shows a message box and returns 0, the Integer default.
    ''' </summary>
    Public Shared Function FindApLayersDataMgr(ByVal pApLayersNode As XmlNode, _
                                      ByVal ConfigNodeName As String, _
                                      ByRef sMsg As String, _
                                      ByVal sTitle As String, _
                                      ByVal sHelpFileName As String, _
                                      ByVal sHelpTopic As String, _
                                      Optional ByVal iVerify As Integer = 1, _
                                      Optional ByVal iUseCustForm As Integer = 0, _
                                      Optional ByVal nCols As Integer = 1, _
                                      Optional ByVal iGap As Integer = 5, _
                                      Optional ByVal iMinInputWidth As Integer = 100, _
                                      Optional ByVal iMinLabelWidth As Integer = 110, _
                                      Optional ByVal dChar2Width As Double = 0.75, _
                                      Optional ByVal iUseDescName As Integer = 1, _
                                      Optional ByVal oApForm As ApForm = Nothing) As Integer


        If pApLayersNode Is Nothing Then MsgBox("ApLayers node is nothing") : Exit Function

        Dim pApLayers As ApLayers
        Dim pApLayer As ApLayer
        pApLayers = apProgMgr.GetApLayers(pApLayersNode, "TagName")

        If Not pApLayers Is Nothing AndAlso pApLayers.Count > 0 Then
            For Each pApLayer In pApLayers.Values
                pApLayer.ForInput = True
                pApLayer.AllowNull = True
            Next
            FindApLayersDataMgr = ApConfig.FindApLayers(pApLayers, ConfigNodeName, sMsg, sTitle, sHelpFileName, sHelpTopic, iVerify, iUseCustForm, _
                                           nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, oApForm, 1)
        Else
            MsgBox("In valid ApLayers definition node:" & vbCrLf & pApLayersNode.OuterXml)
        End If

    End Function

    ''' <summary>
    ''' Scans the top-level layers of the current document's focus map and takes the first whose
    ''' name matches. Returns Nothing when none match. A match that is not a feature layer fails the
    ''' conversion to IFeatureLayer on return.
    ''' </summary>
    Public Shared Function GetFeatureLayer(ByRef LayerName As String) As IFeatureLayer
        Dim theLayer As ILayer
        Dim p As Integer
        Dim pDoc As IMxDocument
        Dim pMap As IMap

        theLayer = Nothing

        pDoc = g_pApp.Document
        pMap = pDoc.FocusMap

        For p = 0 To pMap.LayerCount - 1
            If pMap.Layer(p).Name = LayerName Then
                theLayer = pMap.Layer(p)
                Exit For
            End If
        Next

        GetFeatureLayer = theLayer
    End Function
    ''' <summary>
    ''' FindField returns -1 when no field has that name, so callers must check the index.
    ''' </summary>
    Public Shared Function GetFieldIndex(ByRef theTable As ITable, ByRef FieldName As String) As Integer

        Return theTable.Fields.FindField(FieldName)

    End Function

    ''' <summary>
    ''' Adds the FieldIndex value of every row to theCollection, keyed by the row's ObjectID as
    ''' text. Each substitute applies only when passed. They are tested in order (null, negative,
    ''' non-numeric, numeric), so a later match overrides an earlier one. Example: -3 with NegValue
    ''' 0 and NumericValue 1 gives 1. DBNull is non-numeric, so NonNumericValue overrides NullValue.
    ''' </summary>
    Public Shared Sub FillOIDvalCollection(ByRef pTable As ESRI.ArcGIS.Geodatabase.ITable, _
                                            ByRef FieldIndex As Integer, _
                                            ByRef theCollection As Collection, _
                            Optional ByRef NullValue As Object = Nothing, _
                            Optional ByRef NegValue As Object = Nothing, _
                            Optional ByRef NonNumericValue As Object = Nothing, _
                            Optional ByRef NumericValue As Object = Nothing)

        Dim aValue, outVal As Object
        Dim pCursor As ICursor
        Dim pRow As IRow

        ' No filter means every row is visited; False requests a non-recycling cursor.
        pCursor = pTable.Search(Nothing, False)

        pRow = pCursor.NextRow

        Do Until pRow Is Nothing

            aValue = pRow.Value(FieldIndex)

            outVal = aValue

            If IsDBNull(aValue) And Not IsNothing(NullValue) Then
                outVal = NullValue
            End If

            ' IsNumeric also accepts text that parses as a number, so such text gets the numeric
            ' substitutes.
            If IsNumeric(aValue) Then
                If aValue < 0 And Not IsNothing(NegValue) Then outVal = NegValue
            End If

            If Not IsNumeric(aValue) And Not IsNothing(NonNumericValue) Then
                outVal = NonNumericValue
            End If

            If IsNumeric(aValue) And Not IsNothing(NumericValue) Then
                outVal = NumericValue
            End If

            theCollection.Add(outVal, pRow.OID)

            pRow = pCursor.NextRow

        Loop
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)


    End Sub
    ''' <summary>
    ''' Works like FillOIDvalCollection but keys on the ID field's value, with optional status-bar
    ''' progress and cancelling. Returns iUserCancelled on cancel and iSucceed otherwise.
    ''' </summary>
    Public Shared Function FillIDvalCollection(ByRef pTable As ESRI.ArcGIS.Geodatabase.ITable, _
                                                ByRef IDFieldIndex As Integer, _
                                                ByRef ValFieldIndex As Integer, _
                                                ByRef theCollection As Collection, _
                            Optional ByRef NullValue As Object = Nothing, _
                            Optional ByRef NegValue As Object = Nothing, _
                            Optional ByRef NonNumericValue As Object = Nothing, _
                            Optional ByRef NumericValue As Object = Nothing, _
                            Optional ByRef ShowProgress As Boolean = False) As Short

        Dim aValue As Object
        Dim outVal As Object
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim i As Integer
        Dim pStepProg As IStepProgressor
        Dim pStatusBar As IStatusBar
        Dim theKey As Object
        Dim pCancelTracker As ITrackCancel

        pCursor = pTable.Search(Nothing, False)

        pRow = pCursor.NextRow
        If ShowProgress Then
            pStatusBar = g_pApp.StatusBar
            pStepProg = pStatusBar.ProgressBar
            pStepProg.Show()
            Dim sProgID As String = "{EB16E597-B4F7-11D0-865F-0000F8751720}"
            ' the ID associated with the cancel tracker 
            Dim uid As New System.Guid(sProgID)

            pCancelTracker = System.Activator.CreateInstance(System.Type.GetTypeFromCLSID(uid))
            With pStepProg
                ' The range is the full row count, and each row advances one step.
                .MaxRange = pTable.RowCount(Nothing)  '04/05/2007 - force it to loop thru the whole list
                .MinRange = 0
                .Position = 0
            End With
        End If
        Do Until pRow Is Nothing
            If ShowProgress Then
                ' When Continue reports a cancel, the progressor is hidden and the cursor released
                ' before the early return. Rows already added stay in theCollection.
                If Not pCancelTracker.Continue() Then
                    pStepProg.Hide()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                    FillIDvalCollection = esriApFrameError.iUserCancelled
                    Return FillIDvalCollection
                End If
            End If
            theKey = pRow.Value(IDFieldIndex)
            aValue = pRow.Value(ValFieldIndex)

            outVal = aValue

            If IsDBNull(aValue) And Not IsNothing(NullValue) Then
                outVal = NullValue
            End If

            If IsNumeric(aValue) Then
                If aValue < 0 And Not IsNothing(NegValue) Then outVal = NegValue
            End If

            If Not IsNumeric(aValue) And Not IsNothing(NonNumericValue) Then
                outVal = NonNumericValue
            End If

            If IsNumeric(aValue) And Not IsNothing(NumericValue) Then
                outVal = NumericValue
            End If

            ' A duplicate or null ID makes Add fail, so that row is dropped and the first value for
            ' a key wins. Any other error (the search, a field index, a row read) is raised.
            On Error Resume Next
            theCollection.Add(outVal, theKey)
            On Error GoTo 0

            pRow = pCursor.NextRow
            If ShowProgress Then
                i = i + 1
                pStepProg.Step()
                pStepProg.Message = "Building ID collection " & i & ".. Hit Esc to Cancel"
            End If
        Loop
        ' The progressor exists only when ShowProgress was set.
        If Not pStepProg Is Nothing Then pStepProg.Hide()
        System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)

        FillIDvalCollection = esriApFrameError.iSucceed

    End Function

End Class
