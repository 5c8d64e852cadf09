' Helpers shared by the watershed tools: two of them set up form layout arguments and hand a layer
' collection or XML layer node to ApConfig.FindApLayers, and extractByPolygon clips a raster to a
' polygon that may have several parts and holes, using Spatial Analyst operators and the Con_sa
' geoprocessing tool. The rest read the focus map and tables: they find a layer by name, build
' Collections of row values keyed by OID or by an ID field, open a cursor over a selection or a
' whole table, buffer a feature into a graphic element and swap two values. The shared g_pApp must
' be assigned before any helper that reaches the map, status bar or document, and helpFileName
' before FindLayers.
Option Strict Off
Option Explicit On

Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro

Imports System.Windows.Forms

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing

Imports ESRI.ArcGIS.DataSourcesRaster

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoAnalyst

Imports System.Xml

Imports ESRI.ArcGIS.SpatialAnalyst


Partial Public Class ApConfigWSHP
    Inherits ApConfig
    Public Const ConfigFileName As String = "ArcHydroTools.xml"
    ''' <summary>
    ''' Shared application reference; GetFeatureLayer, BufferFeature and FillIDvalCollection with
    ''' ShowProgress dereference it, so they fail if it was never set.
    ''' </summary>
    Public Shared g_pApp As IApplication

#Region "Shared Properties"


    ' could be both Resx file name or MCL file name
    Private Shared mHelpFileName As String

    ''' <summary>
    ''' FindLayers appends this value to ApConfig.getExePath to build the help file path it passes
    ''' to the layer form.
    ''' </summary>
    Public Shared Property helpFileName() As String
        Get
            Return mHelpFileName
        End Get
        Set(ByVal value As String)
            mHelpFileName = value
        End Set
    End Property

#End Region
#Region "infrastructure functions "
    ''' <summary>
    ''' Fills cApLayers through ApConfig.FindApLayers using the configuration node found in
    ''' ConfigFileName beside the executable; returns that call's status, or 2 with sMsg prefixed
    ''' "FindLayers,-192" if anything throws.
    ''' </summary>
    Public Shared Function FindLayers(ByRef cApLayers As ApLayers, ByVal sHelpTopic As String, ByRef sMsg As String) As Integer
        Dim iStat As Integer = 0
        ' Held at 0, so the default form path below runs and oApForm stays Nothing; 1 would build
        ' an ApUserForm with auto layout, any other value would use that form as defined.
        Dim iUseCustForm As Integer = 0
        Try

            Dim pProgCfgMgr As ApProgCfgMgr = ApConfigWork.apProgMgr

            Dim ProgName As String = "Data Management."
            Dim sHelpFileName As String = ApConfig.getExePath & helpFileName

            Dim iVerify As Integer = 1                              ' First iteration, calll FindApLayers
            Dim nCols As Integer = 1
            Dim iGap As Integer = 5
            Dim iMinLabelWidth As Integer = 100
            Dim iMinInputWidth As Integer = 100
            Dim dChar2Width As Double = 0.85                        ' Hard to control with 4 columns, make each layer name takes only 1 row
            Dim iUseDescName As Integer = 1
            Dim ConfigNodeName As String
            Dim oApForm As ApForm = Nothing
            ' The node name comes from the XML configuration file in the executable folder, the
            ' same file for every call.
            ConfigNodeName = ApConfig.ConfigNodeName(getExePath() & ConfigFileName)
            If iUseCustForm = 0 Then                    ' use default form
                oApForm = Nothing
            Else
                oApForm = New ApUserForm                ' construct custom form
                If iUseCustForm = 1 Then                ' autolayout custom form
                    iUseDescName = 1
                Else
                    iUseDescName = 0                    ' use form as defined
                End If
            End If
            iStat = ApConfig.FindApLayers(cApLayers, ConfigNodeName, sMsg, ProgName, sHelpFileName, sHelpTopic, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, iMinLabelWidth, dChar2Width, iUseDescName, oApForm, 1)


        Catch ex As Exception
            ' 2 is the failure status handed back to the caller; sMsg carries the exception text.
            iStat = 2
            sMsg = "FindLayers,-192 " + ex.Message
        End Try
        Return iStat

    End Function

    ''' <summary>
    ''' Builds an ApLayers set from an XML definition node (keyed by "TagName"), marks every layer
    ''' as an input that may be null, then runs ApConfig.FindApLayers with the given layout settings
    ''' and returns its status.
    ''' </summary>
    Public Shared Function FindApLayersDataMgr(ByVal pApLayersNode As XmlNode, ByVal ConfigNodeName As String, ByRef sMsg As String, _
                                            ByVal sTitle As String, ByVal sHelpFileName As String, ByVal sHelpTopic As String, _
                                            Optional ByVal iVerify As Integer = 1, Optional ByVal iUseCustForm As Integer = 0, Optional ByVal nCols As Integer = 1, _
                                            Optional ByVal iGap As Integer = 5, Optional ByVal iMinInputWidth As Integer = 100, Optional ByVal iMinLabelWidth As Integer = 110, Optional ByVal dChar2Width As Double = 0.75, _
                                            Optional ByVal iUseDescName As Integer = 1, Optional ByVal oApForm As ApForm = Nothing) As Integer
        Dim iStatus As Integer
        ' iStatus is still the Integer default 0 here, so a missing node returns 0 after the
        ' message box, as does an empty layer set below.
        If pApLayersNode Is Nothing Then
            MsgBox("ApLayers node is nothing")
            Return iStatus
        End If
        Dim oApLayers As ApLayers
        oApLayers = ApConfigWork.apProgMgr.GetApLayers(pApLayersNode, "TagName")

        If oApLayers IsNot Nothing AndAlso oApLayers.Count > 0 Then
            For Each oL As ApLayer In oApLayers.Values
                oL.ForInput = True
                oL.AllowNull = True ' Attempt to force form to show. 
            Next
            iStatus = ApConfig.FindApLayers(oApLayers, ConfigNodeName, sMsg, sTitle, sHelpFileName, _
                                            sHelpTopic, iVerify, iUseCustForm, nCols, iGap, iMinInputWidth, _
                                            iMinLabelWidth, dChar2Width, iUseDescName, oApForm, 1)
        Else
            MsgBox("In valid ApLayers definition node:" & vbCrLf & pApLayersNode.OuterXml)
        End If

        Return iStatus
    End Function
#End Region


#Region " Functions using ArcObjects Library"
    ''' <summary>
    ''' Splits the polygon into parts, rasterizes each over pRaster and combines them; any runtime
    ''' error jumps to L0, which retries with a cleaned-up copy of the whole polygon. pWksTmp, when
    ''' given, is the output workspace for both the operators and the intermediate grids.
    ''' </summary>
    Public Shared Function extractByPolygon(ByVal pRaster As IGeoDataset, ByVal pPolygon As IPolygon, Optional ByVal nBufferDist As Short = 6, Optional ByVal ThresholdPCT As Double = 0, Optional ByRef pWksTmp As IWorkspace = Nothing) As IGeoDataset
        On Error GoTo L0
        Dim pPolygons As dCollection
        Dim pPoly As IPolygon
        Dim oPoly As Object
        Dim pExtractionOp As IExtractionOp
        Dim pTmpRaster As IRaster
        Dim pOutRaster As IRaster
        Dim iCount As Short
        Dim pCondOp As IConditionalOp
        Dim pTopoOp As ITopologicalOperator
        Dim pBufPoly As IPolygon
        Dim dCellSize As Double
        Dim pBufRaster As IRaster
        Dim pRasterProps As IRasterProps
        Dim pLogicalOp As ILogicalOp
        Dim sMsg As String
        Dim pArea As IArea
        Dim dBufferDist As Double
        Dim bHasHoles As Boolean
        Dim pEnv As IRasterAnalysisEnvironment
        Dim sRasterName As String
        Dim pGP As IGeoProcessor
        Dim pGPUtils As IGPUtilities2 = New GPUtilities
        pGP = New GeoProcessor
        ' The current geoprocessor settings are saved so they can be restored on both exits;
        ' overwrite is needed because every call writes the same "returngr" output.
        Dim bAddOutputs As Boolean = pGP.AddOutputsToMap
        Dim bOverwrite As Boolean = pGP.OverwriteOutput
        pGP.AddOutputsToMap = False
        pGP.OverwriteOutput = True
        pPolygons = ApConfigWork.apProgMgr.pUtils.GetPolygons(pPolygon, sMsg, ThresholdPCT)
        pExtractionOp = New RasterExtractionOp
        ' pEnv is only assigned here or in the multipart branch when pWksTmp is given; without it
        ' each ConvertGeometryToGrid call below fails under Resume Next and the
        ' IExtractionOp.Polygon fallback is used instead.
        If pWksTmp IsNot Nothing Then
            pEnv = pExtractionOp
            pEnv.OutWorkspace = pWksTmp
        End If
        Dim pVarArray As IVariantArray
        Dim pCleanPoly As IPolygon
        If pPolygons.Count = 1 Then
            For Each oPoly In pPolygons
                pPoly = oPoly
                ' Resume Next confines a conversion failure to this call; pOutRaster then stays
                ' Nothing and triggers the extraction fallback.
                On Error Resume Next
                pOutRaster = RasterHelper.ConvertGeometryToGrid(pEnv.OutWorkspace.PathName, pPoly, sRasterName, pEnv.OutWorkspace.PathName)
                On Error GoTo L0
                If pOutRaster Is Nothing Then
                    ' The third argument keeps the cells inside the polygon.
                    pOutRaster = pExtractionOp.Polygon(pRaster, pPoly, True)
                    Exit For
                End If
                pVarArray = New VarArray
                pVarArray.Add(pOutRaster)
                pVarArray.Add(pRaster)
                pVarArray.Add(System.IO.Path.Combine(pEnv.OutWorkspace.PathName, "returngr"))
                ' Con_sa takes pRaster's values where the polygon grid is true and writes them to
                ' "returngr", which is then reopened as the result raster.
                pGP.Execute("Con_sa", pVarArray, Nothing)
                pOutRaster = pGPUtils.OpenRasterDatasetFromString(System.IO.Path.Combine(pEnv.OutWorkspace.PathName, "returngr")).CreateDefaultRaster()
                Exit For
            Next
        Else
            bHasHoles = False
            pLogicalOp = New RasterMathOps
            pCondOp = New RasterConditionalOp
            If pWksTmp IsNot Nothing Then
                pEnv = pLogicalOp
                pEnv.OutWorkspace = pWksTmp
                pEnv = pCondOp
                pEnv.OutWorkspace = pWksTmp
            End If
            ' A negative minimum buffer in cells becomes 5 (the parameter default is 6).
            If nBufferDist < 0 Then
                nBufferDist = 5
            End If
            pRasterProps = pRaster
            dCellSize = pRasterProps.MeanCellSize().X
            iCount = 0
            ' dBufferDist starts at 0 and adds the square root of the area of every part after the
            ' first, skipping non-positive areas; it is doubled and floored at nBufferDist cells.
            ' Example: later parts of 400 and 100 give (20+10)*2 = 60; with 10-unit cells and
            ' nBufferDist 6 the floor is also 60. A single later part of 25 gives 10, raised to
            ' 60.
            For Each oPoly In pPolygons
                If iCount <> 0 Then
                    pPoly = oPoly
                    pArea = pPoly
                    If pArea.Area > 0 Then
                        dBufferDist += pArea.Area ^ 0.5
                    End If
                End If
                iCount += 1
            Next
            dBufferDist *= 2
            If dBufferDist < nBufferDist * dCellSize Then
                dBufferDist = nBufferDist * dCellSize
            End If
            iCount = 0
            ' Positive-area parts are merged into pOutRaster; zero and negative areas only set
            ' bHasHoles, and of these only negative areas are handled afterwards as holes.
            For Each oPoly In pPolygons
                pPoly = oPoly
                pArea = pPoly
                iCount += 1
                If pArea.Area > 0 Then
                    ' Cleared first because a failed conversion under Resume Next would otherwise
                    ' leave the previous part's raster in place.
                    pTmpRaster = Nothing
                    On Error Resume Next
                    pTmpRaster = RasterHelper.ConvertGeometryToGrid(pEnv.OutWorkspace.PathName, pPoly, sRasterName, pEnv.OutWorkspace.PathName)
                    On Error GoTo L0
                    If pTmpRaster Is Nothing Then
                        pTmpRaster = pExtractionOp.Polygon(pRaster, pPoly, True)
                    Else
                        pCondOp = New RasterConditionalOp
                        pTmpRaster = pCondOp.Con(pTmpRaster, pRaster)
                    End If
                    ' The first positive part is combined with its own buffer: the first Con keeps
                    ' buffer cells where the part raster is NoData, and the second keeps buffer
                    ' cells where that intermediate is NoData.
                    If pOutRaster Is Nothing Then
                        pTopoOp = pPoly
                        pBufPoly = pTopoOp.Buffer(dBufferDist)
                        On Error Resume Next
                        pBufRaster = RasterHelper.ConvertGeometryToGrid(pEnv.OutWorkspace.PathName, pBufPoly, sRasterName, pEnv.OutWorkspace.PathName)
                        On Error GoTo L0
                        If pBufRaster Is Nothing Then
                            pBufRaster = pExtractionOp.Polygon(pRaster, pBufPoly, True)
                        Else
                            pCondOp = New RasterConditionalOp
                            pBufRaster = pCondOp.Con(pBufRaster, pRaster)
                        End If
                        pTmpRaster = pCondOp.Con(pLogicalOp.IsNull(pTmpRaster), pBufRaster)
                        pOutRaster = pCondOp.Con(pLogicalOp.IsNull(pTmpRaster), pBufRaster)
                    Else
                        ' Later parts only fill cells that are still NoData, so where parts
                        ' overlap the value already in pOutRaster is kept.
                        pOutRaster = pCondOp.Con(pLogicalOp.IsNull(pOutRaster), pTmpRaster, pOutRaster)
                    End If
                Else
                    bHasHoles = True
                End If
            Next
            ' Each negative-area part is rasterized, and pOutRaster is kept only where that hole
            ' raster is NoData, which removes the hole cells.
            If bHasHoles Then
                For Each oPoly In pPolygons
                    pPoly = oPoly
                    pArea = pPoly
                    If pArea.Area < 0 Then
                        pTmpRaster = Nothing
                        On Error Resume Next
                        pTmpRaster = RasterHelper.ConvertGeometryToGrid(pEnv.OutWorkspace.PathName, pPoly, sRasterName, pEnv.OutWorkspace.PathName)
                        On Error GoTo L0
                        If pTmpRaster Is Nothing Then
                            pTmpRaster = pExtractionOp.Polygon(pRaster, pPoly, True)
                        Else
                            pCondOp = New RasterConditionalOp
                            pTmpRaster = pCondOp.Con(pTmpRaster, pRaster)
                        End If
                        pOutRaster = pCondOp.Con(pLogicalOp.IsNull(pTmpRaster), pOutRaster)
                    End If
                Next
            End If
        End If
        ' Success path: the geoprocessor settings are restored before returning, just as at the
        ' end of L0.
        extractByPolygon = pOutRaster
        pGP.AddOutputsToMap = bAddOutputs
        pGP.OverwriteOutput = bOverwrite
        Exit Function
' Error fallback under Resume Next: cleans the original polygon and rasterizes it whole through
' the same grid-plus-Con_sa or extraction path as the single-part case; errors here are swallowed,
' so the result can be Nothing.
L0:
        On Error Resume Next
        pCleanPoly = ApConfigWork.apProgMgr.pUtils.PolygonCleanUp(pPolygon)
        pOutRaster = RasterHelper.ConvertGeometryToGrid(pEnv.OutWorkspace.PathName, pCleanPoly, sRasterName, pEnv.OutWorkspace.PathName)
        If pOutRaster Is Nothing Then
            pOutRaster = pExtractionOp.Polygon(pRaster, pCleanPoly, True)
        Else
            pVarArray = New VarArray
            pVarArray.Add(pOutRaster)
            pVarArray.Add(pRaster)
            pVarArray.Add(System.IO.Path.Combine(pEnv.OutWorkspace.PathName, "returngr"))
            pGP.Execute("Con_sa", pVarArray, Nothing)
            pOutRaster = pGPUtils.OpenRasterDatasetFromString(System.IO.Path.Combine(pEnv.OutWorkspace.PathName, "returngr")).CreateDefaultRaster()
        End If
        extractByPolygon = pOutRaster
        pGP.AddOutputsToMap = bAddOutputs
        pGP.OverwriteOutput = bOverwrite
    End Function

    ''' <summary>
    ''' Scans only the top-level layers of the focus map for an exact name match and returns the
    ''' first one, converted to IFeatureLayer on return; returns Nothing when no name matches.
    ''' </summary>
    Public Shared Function GetFeatureLayer(ByRef LayerName As String) As IFeatureLayer
        Dim my_Layer As ILayer = Nothing
        Dim pMap As IMap, pMxDoc As IMxDocument
        pMxDoc = g_pApp.Document
        pMap = pMxDoc.FocusMap
        Dim iCount As Integer
        For iCount = 0 To pMap.LayerCount - 1
            If pMap.Layer(iCount).Name = LayerName Then
                my_Layer = pMap.Layer(iCount)
                Exit For
            End If
        Next
        Return my_Layer
    End Function

    ''' <summary>
    ''' Returns the position FindField reports for the name, which is -1 when the table has no such
    ''' field.
    ''' </summary>
    Public Shared Function GetFieldIndex(ByRef theTable As ITable, ByRef FieldName As String) As Integer
        Dim theFieldsObj As IFields, theIndex As Integer
        theFieldsObj = theTable.Fields
        theIndex = theFieldsObj.FindField(FieldName)
        Return theIndex
    End Function

    ''' <summary>
    ''' Adds one entry per table row keyed by the row's OID as text. Each optional substitute is
    ''' tested against the original value in order, so later rules win: with NegValue 0 and
    ''' NumericValue 1, a value of -3 is stored as 1, and a DBNull is stored as NonNumericValue when
    ''' both that and NullValue are given.
    ''' </summary>
    Public Shared Sub FillOIDvalCollection(ByRef pTable As ITable, ByRef FieldIndex As Integer, ByRef theCollection As Collection, Optional ByRef NullValue As Object = Nothing, Optional ByRef NegValue As Object = Nothing, Optional ByRef NonNumericValue As Object = Nothing, Optional ByRef NumericValue As Object = Nothing)
        Dim theCursor As ICursor
        theCursor = pTable.Search(Nothing, False)

        Dim theRow As IRow
        theRow = theCursor.NextRow
        Do Until theRow Is Nothing
            Dim theVal As Object = theRow.Value(FieldIndex)
            Dim theV0 As Object = theVal
            If IsDBNull(theV0) And Not IsNothing(NullValue) Then theVal = NullValue
            If IsNumeric(theV0) Then If theV0 < 0 And Not IsNothing(NegValue) Then theVal = NegValue
            If Not IsNumeric(theV0) And Not IsNothing(NonNumericValue) Then theVal = NonNumericValue
            If IsNumeric(theV0) And Not IsNothing(NumericValue) Then theVal = NumericValue
            theCollection.Add(theVal, CStr(theRow.OID))
            theRow = theCursor.NextRow
        Loop
        ' The cursor is released explicitly once the loop reaches the last row.
        System.Runtime.InteropServices.Marshal.ReleaseComObject(theCursor)

    End Sub

    ''' <summary>
    ''' Same value substitution as FillOIDvalCollection, but keyed by the text of another field;
    ''' returns esriOK, or esriCancel when the user cancels while progress is shown, leaving the
    ''' rows read so far in the collection.
    ''' </summary>
    Public Shared Function FillIDvalCollection(ByRef pTable As ITable, ByRef IDFieldIndex As Integer, ByRef ValFieldIndex As Integer, ByRef theCollection As Collection, Optional ByRef NullValue As Object = Nothing, Optional ByRef NegValue As Object = Nothing, Optional ByRef NonNumericValue As Object = Nothing, Optional ByRef NumericValue As Object = Nothing, Optional ByRef ShowProgress As Boolean = False) As Short

        Dim theCursor As ICursor
        theCursor = pTable.Search(Nothing, False)

        Dim theRow As IRow
        theRow = theCursor.NextRow
        Dim theID As Object, theVal As Object, theV0 As Object
        Dim pStatusBar As IStatusBar, pStepProg As IStepProgressor
        Dim iCount As Integer
        Dim pTrackCancel As ITrackCancel
        ' The progress range is the table's full row count; each row advances the bar by one step.
        If ShowProgress Then
            pStatusBar = g_pApp.StatusBar
            pStepProg = pStatusBar.ProgressBar
            pStepProg.Show()
            pTrackCancel = New CancelTracker
            With pStepProg
                .MaxRange = pTable.RowCount(Nothing)
                .MinRange = 0
                .Position = 0
            End With
        End If
        Do Until theRow Is Nothing
            If ShowProgress Then
                ' Cancel is checked before each row; on cancel the bar is hidden and the cursor
                ' released before returning.
                If Not pTrackCancel.Continue() Then
                    pStepProg.Hide()
                    System.Runtime.InteropServices.Marshal.ReleaseComObject(theCursor)
                    FillIDvalCollection = esriStatus.esriCancel
                    Exit Function
                End If
            End If
            theID = theRow.Value(IDFieldIndex)
            theVal = theRow.Value(ValFieldIndex)
            theV0 = theVal
            If IsDBNull(theV0) And Not IsNothing(NullValue) Then theVal = NullValue
            If IsNumeric(theV0) Then
                If theV0 < 0 And Not IsNothing(NegValue) Then theVal = NegValue
            End If
            If Not IsNumeric(theV0) And Not IsNothing(NonNumericValue) Then theVal = NonNumericValue
            If IsNumeric(theV0) And Not IsNothing(NumericValue) Then theVal = NumericValue
            ' With Resume Next a failing Add is skipped, whether from a duplicate ID key or an ID
            ' that CStr cannot convert such as DBNull: the first row for an ID wins. Any other
            ' error (the search, a field index, a row read) is raised to the caller.
            On Error Resume Next
            theCollection.Add(theVal, CStr(theID))
            On Error GoTo 0
            theRow = theCursor.NextRow
            If ShowProgress Then
                iCount += 1
                pStepProg.Step()
                pStepProg.Message = "Building ID collection " & iCount & ".. Hit Esc to Cancel"
            End If
        Loop
        ' pStepProg is only assigned when ShowProgress is set, so this hides the bar only in that
        ' case.
        If Not pStepProg Is Nothing Then
            pStepProg.Hide()
        End If
        System.Runtime.InteropServices.Marshal.ReleaseComObject(theCursor)
        FillIDvalCollection = esriStatus.esriOK

    End Function

    ''' <summary>
    ''' Returns through pCursor a cursor over the selected rows when there is a selection, otherwise
    ''' over all rows with numRows set to the table's row count; objects that are neither feature
    ''' layers nor standalone tables leave every output untouched.
    ''' </summary>
    Public Shared Sub GetCursorSelNoSel(ByRef pTable As ITable, ByRef pCursor As ICursor, Optional ByRef numRows As Integer = 0, Optional ByRef UsingSelection As Boolean = False)
        ' numRows is irrelevant when Using Selection = true

        If Not TypeOf pTable Is IFeatureLayer And Not TypeOf pTable Is IStandaloneTable Then Exit Sub

        Dim pSel As ISelectionSet = CType(pTable, ITableSelection).SelectionSet
        If pSel.Count = 0 Then
            pCursor = pTable.Search(Nothing, False)
            numRows = pTable.RowCount(Nothing)
            UsingSelection = False
            Exit Sub
        End If
        pSel.Search(Nothing, False, pCursor)
        numRows = pSel.Count
        UsingSelection = True
    End Sub

    ''' <summary>
    ''' Returns a new PolygonElement whose geometry is the feature's shape buffered by BufferDist,
    ''' or Nothing when no feature is passed.
    ''' </summary>
    Public Shared Function BufferFeature(ByRef theFeature As IFeature, ByRef BufferDist As Double) As IElement
        Dim pMxDoc As IMxDocument, pActiveV As IActiveView, pGraphicsContainer As IGraphicsContainer, pFeatureLayer As IFeatureLayer, pFeatureSelection As IFeatureSelection
        Dim theGeometry As ITopologicalOperator, theBuffer As IElement
        pMxDoc = g_pApp.Document
        pActiveV = pMxDoc.FocusMap
        pGraphicsContainer = pMxDoc.FocusMap

        If Not theFeature Is Nothing Then

            theGeometry = theFeature.Shape
            theBuffer = New PolygonElement
            theBuffer.Geometry = theGeometry.Buffer(BufferDist)
        End If
        BufferFeature = theBuffer
    End Function

    ''' <summary>
    ''' Exchanges the two ByRef values through a temporary.
    ''' </summary>
    Public Shared Sub Swap(ByRef Var1 As Object, ByRef Var2 As Object)
        Dim VarTemp As Object
        VarTemp = Var1
        Var1 = Var2
        Var2 = VarTemp
    End Sub

#End Region

End Class
