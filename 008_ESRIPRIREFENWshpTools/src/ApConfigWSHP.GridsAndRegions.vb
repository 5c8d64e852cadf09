' Helpers for raster and region setup. MakePermanentGrid copies a raster's dataset into a named
' grid with the CopyRaster_management geoprocessing tool, using OpenGridDataset both to check for
' an existing target and to reopen the copy. PreprocessRegions finds the region grid, HUC region
' table and polygon layer by tag name and appends one table row per region result for each feature
' the cursor yields. SetNewDefaultEnvironment builds the default raster analysis settings from a
' grid, using GetTempRasterWorkspace when the caller gives no output workspace. The remaining
' shared functions are small standalone utilities for geometry parts, the mouse cursor,
' selections, decimal separators and running an external process.
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApHydro
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports System.Security


Partial Public Class ApConfigWSHP
    Inherits ApConfig

#Region "Public Const"


    ''' <summary>
    ''' Tag names that PreprocessRegions passes to GetApLayerByTagName to reach the region grid
    ''' layer and the HUC region table; FN_HUCNAME is the table field that receives each feature's
    ''' name.
    ''' </summary>
    Public Const LN_REGIONGRID As String = "RegionGrid"
    Public Const LN_HUCREGIONTABLE As String = "HUCRegionTable"
    Public Const FN_HUCNAME As String = "HUCNAME"



    ''' <summary>
    ''' Geoprocessor environment names that MakePermanentGrid reads only when it is given an empty
    ''' workspace path; workspace is tried before scratchworkspace.
    ''' </summary>
    Public Const K_ENVNAME_WORKSPACE As String = "workspace"
    Public Const K_ENVNAME_SCRATCHWORKSPACE As String = "scratchworkspace"


#End Region

#Region "Public functions"

    ''' <summary>
    ''' Picks the part with the greatest curve length. Only a strictly greater length replaces the
    ''' current pick, so ties keep the earlier part: lengths 5, 9, 9 return the second part. An
    ''' empty collection returns Nothing, and a part that cannot be cast to a point collection and
    ''' curve throws, so the whole call returns Nothing.
    ''' </summary>
    Public Shared Function GetLongestGeometry(ByVal pGeomCol As IGeometryCollection) As IGeometry
        Try
            Dim pGeom As IGeometry


            Dim iLongestLength As Double
            Dim pLongestGeom As IGeometry = Nothing
            For i As Short = 0 To pGeomCol.GeometryCount - 1
                pGeom = pGeomCol.Geometry(i)
                Dim tempgeomCol As IGeometryCollection = New Polyline
                Dim pCurve As ICurve = CType(pGeom, IPointCollection)
                ' The first part seeds the running maximum, so no starting length is needed.
                If i = 0 Then
                    pLongestGeom = pGeom
                    iLongestLength = pCurve.Length
                Else
                    If pCurve.Length > iLongestLength Then
                        iLongestLength = pCurve.Length
                        pLongestGeom = pGeom
                    End If
                End If
            Next i
            Return pLongestGeom

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the reopened copy, or Nothing with exMessage explaining why. An existing dataset of
    ''' the same name is deleted first only when overwrite is True; otherwise the call stops.
    ''' </summary>
    Public Shared Function MakePermanentGrid(ByVal raster As IRaster, ByVal workspacePath As String, ByVal saveName As String, ByVal overwrite As Boolean, ByRef exMessage As String) As IRasterDataset

        Dim pNewwsF2 As IWorkspaceFactory2 = Nothing
        Dim pWorksp As IWorkspace = Nothing
        Try
            ' An empty path falls back to the geoprocessor's workspace, then its scratch
            ' workspace; if both are empty nothing is copied.
            If (workspacePath = "") Then
                Dim gp As IGeoProcessor
                gp = New GeoProcessor

                workspacePath = gp.GetEnvironmentValue(K_ENVNAME_WORKSPACE)
                If workspacePath = "" Then
                    workspacePath = gp.GetEnvironmentValue(K_ENVNAME_SCRATCHWORKSPACE)
                    If workspacePath = "" Then
                        exMessage = "Raster can not be copied to empty workspace path!"
                        Return Nothing
                    End If
                End If

            End If

            ' The copy source is the dataset behind the raster's first band, not the IRaster
            ' object itself.
            Dim pGridIpRD As IRasterDataset = CType(raster, IRasterBandCollection).Item(0).RasterDataset
            If Not pGridIpRD.CanCopy Then
                exMessage = "Cannot copy the raster dataset " & pGridIpRD.CompleteName
                Return Nothing
            End If
            ' This lookup only tests whether the target already exists; a Nothing result lets the
            ' copy go ahead.
            Dim pRD As IRasterDataset = OpenGridDataset(workspacePath, saveName, exMessage)
            If pRD IsNot Nothing Then
                If overwrite Then
                    Dim pDataSet As IDataset = CType(pRD, IDataset)
                    If pDataSet.CanDelete Then
                        pDataSet.Delete()
                    Else
                        exMessage = "Cannot delete the raster dataset " & saveName
                        Return Nothing
                    End If
                Else
                    exMessage = saveName & " exist in " & workspacePath
                    Return Nothing
                End If
            End If

            ' The workspace is opened only to confirm that the path can be reached; the copy
            ' itself is given the output as a path string.
            pWorksp = New ApUtilsGen().OpenVectorWorkSpace(workspacePath, 0)
            If pWorksp Is Nothing Then
                exMessage = "Cannot create a raster workspace for the path " & workspacePath & "."
                Return Nothing
            Else
                ' The geoprocessor's add-to-map and overwrite settings are saved here and restored
                ' in the inner Finally, so they return to their earlier values even if Execute
                ' throws.
                Dim gp As IGeoProcessor = New GeoProcessorClass
                Dim bAddToMap As Boolean = gp.AddOutputsToMap
                Dim bOverwrite As Boolean = gp.OverwriteOutput
                gp.AddOutputsToMap = False
                gp.OverwriteOutput = overwrite
                Dim pParameters As IVariantArray = New VarArray
                pParameters.Add(pGridIpRD)
                pParameters.Add(workspacePath & "\" & saveName)
                Try
                    gp.Execute("CopyRaster_management", pParameters, Nothing)
                Finally
                    gp.AddOutputsToMap = bAddToMap
                    gp.OverwriteOutput = bOverwrite
                End Try

                ' The new dataset is reopened by name so the caller receives a dataset object
                ' rather than the tool's output path.
                pRD = OpenGridDataset(workspacePath, saveName, exMessage)
                Return pRD
            End If
        Catch ex As Exception
            exMessage = ex.ToString
            Return Nothing
        Finally
            ' Releases the COM workspace on every exit path, including the early returns above.
            If (Not pWorksp Is Nothing) Then
                Marshal.ReleaseComObject(pWorksp)
                pWorksp = Nothing
            End If
            If (Not pNewwsF2 Is Nothing) Then
                Marshal.ReleaseComObject(pNewwsF2)
                pNewwsF2 = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Opens saveName inside workspacePath. A trailing backslash is removed before the workspace is
    ''' opened. Only a missing workspace sets exMessage; any other exception, such as a missing
    ''' dataset, returns Nothing with exMessage unchanged.
    ''' </summary>
    Public Shared Function OpenGridDataset(ByVal workspacePath As String, ByVal saveName As String, ByRef exMessage As String) As IRasterDataset
        Dim pWorkspaceFactory As IWorkspaceFactory2 = Nothing
        Dim pWorspace As IWorkspace = Nothing
        Dim pRWorkspace As IRasterWorkspace = Nothing
        Dim pRasterWorkspace As IRasterWorkspace = Nothing
        Dim pUtil As New ApUtilsGen
        Try
            If workspacePath.EndsWith("\") Then
                workspacePath = workspacePath.Substring(0, workspacePath.Length - 1)
            End If
            pWorspace = pUtil.OpenVectorWorkSpace(workspacePath, 0)
            If pWorspace Is Nothing Then
                exMessage = "Workspace " & workspacePath & " does not exist."
                Return Nothing
            Else
                ' A file system workspace is reopened as a raster workspace through its PathName.
                ' Any other workspace type is cast straight to IRasterWorkspace.
                If pWorspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then
                    pRasterWorkspace = pUtil.OpenRasterWorkspace(pWorspace.PathName)
                    Return pRasterWorkspace.OpenRasterDataset(saveName)
                Else
                    pRWorkspace = pWorspace
                    Return pRWorkspace.OpenRasterDataset(saveName)
                End If
            End If
        Catch ex As Exception
            Return Nothing
        Finally
            ' These releases run after the return value has already been produced by
            ' OpenRasterDataset.
            If (Not pRasterWorkspace Is Nothing) Then
                Marshal.ReleaseComObject(pRasterWorkspace)
                pRasterWorkspace = Nothing
            End If
            If (Not pWorspace Is Nothing) Then
                Marshal.ReleaseComObject(pWorspace)
                pWorspace = Nothing
            End If
            If (Not pRWorkspace Is Nothing) Then
                Marshal.ReleaseComObject(pRWorkspace)
                pRWorkspace = Nothing
            End If
            If (Not pWorkspaceFactory Is Nothing) Then
                Marshal.ReleaseComObject(pWorkspaceFactory)
                pWorkspaceFactory = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Adds HUCRegionTable rows for each feature the cursor yields from the LN_CUPOLYGON layer.
    ''' Each row holds the feature's OID and name, a region ID and the area in that region. Returns
    ''' 0 on success and 1 on a failure. Rows are only appended; existing rows are never removed
    ''' here.
    ''' </summary>
    Public Shared Function PreprocessRegions(ByVal pApProgmgr As ApProgworkMgr, ByVal cApLayers As ApLayers, ByRef exMessage As String, sTitle As String) As Long
        Dim pCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pCount As Long
        Dim pRowIter As ICursor = Nothing
        Dim ws As IWorkspace = Nothing
        Dim wsEdit As IWorkspaceEdit = Nothing
        Dim bEditing As Boolean = False
        Try
            Dim regionGridLayer As IRasterLayer = cApLayers.GetApLayerByTagName(LN_REGIONGRID).pLayer
            Dim regionGridGeoDataset As IGeoDataset = regionGridLayer.Raster
            Dim pRasterProps As IRasterProps = CType(regionGridLayer.Raster, IRasterProps)
            ' Cell area is the mean cell width times its height, so 30 by 30 cells give 900 square
            ' map units. Zonal cell counts are multiplied by it below.
            Dim cellArea As Double = pRasterProps.MeanCellSize.X * pRasterProps.MeanCellSize.Y

            Dim pLayer As IFeatureLayer = CType(cApLayers.GetApLayerByTagName(LN_CUPOLYGON).pLayer, ESRI.ArcGIS.Carto.IFeatureLayer)
            Dim pFeatCls As ESRI.ArcGIS.Geodatabase.IFeatureClass = pLayer.FeatureClass
            Dim pFLayer As IFeatureLayer = pLayer

            Dim pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet = Nothing
            Dim isSelectedOnly As Boolean = False
            ' A non-empty message from GetSelectionFeatureLayer means the cursor could not be
            ' built, and the function returns 1.
            Dim sMsg As String = ApConfig.GetSelectionFeatureLayer(pFLayer, pCursor, pCount, pSelectionSet, isSelectedOnly)
            If sMsg <> "" Then
                exMessage = "Could not get the selection set for " & pLayer.Name & "."
                PreprocessRegions = 1
                Exit Function
            End If

            ' The loop below advances with NextFeature, so every feature the cursor returns is
            ' handled.
            Dim pFeature As ESRI.ArcGIS.Geodatabase.IFeature = pCursor.NextFeature  'get first selected feature only 


            'check exist of HUCRegionTable
            Dim hucRegionTab As ITable = cApLayers.GetApLayerByTagName(LN_HUCREGIONTABLE).pTable
            ' Field indexes are looked up once before the loop. If a field is missing, FindField
            ' gives -1, the Value assignment then throws, and the Catch returns 1.
            Dim hucOIDFld As Integer = hucRegionTab.FindField("HUCOID")
            Dim hucNameFld As Integer = hucRegionTab.FindField(FN_HUCNAME)
            Dim regionIDFld As Integer = hucRegionTab.FindField("REGIONID")
            Dim aReAreaFld As Integer = hucRegionTab.FindField("AREAINREGION")
            Dim hucNameIdx As Integer = pFeatCls.FindField(FN_NAME)
            Dim ExtractOp As ESRI.ArcGIS.SpatialAnalyst.IConditionalOp
            Dim InTable As ITable
            Dim pRowCnt As Integer
            Dim area As Double

            While Not pFeature Is Nothing
                ' Extract out all the HUCs from the HUC dataset and


                Dim pQueryFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter = New QueryFilter
                ' Filtering on the feature's OID limits the zone descriptor to this one feature,
                ' with the OID field used as the zone value.
                pQueryFilter.WhereClause = pFeatCls.OIDFieldName & " = " & pFeature.OID
                Dim pFCDescriptor As IFeatureClassDescriptor = New FeatureClassDescriptorClass()
                pFCDescriptor.Create(pFeatCls, pQueryFilter, pFeatCls.OIDFieldName)

                ExtractOp = New RasterConditionalOpClass
                pRowCnt = 0
                ' Each row of this table supplies one new HUC region row: its Value field becomes
                ' REGIONID and its Count field is scaled into AREAINREGION.
                Dim regionCodeTable As ITable = New RasterZonalOpClass().ZonalStatisticsAsTable(regionGridGeoDataset, pFCDescriptor, True)
                ' The previous feature's row cursor is released before it is replaced. The last
                ' one is released after the Try block.
                If Not pRowIter Is Nothing Then Marshal.ReleaseComObject(pRowIter)
                pRowIter = regionCodeTable.Search(Nothing, False)
                Dim pRow As IRow = pRowIter.NextRow

                ws = CType(hucRegionTab, IDataset).Workspace
                wsEdit = CType(ws, IWorkspaceEdit)
                ' The workspace lookup and versioned registration run again for each feature. The
                ' bEditing flag keeps the edit session from being started more than once.
                ApConfigWork.pApProgMgr.pUtils.Try2RegisterAsVersioned(CType(hucRegionTab, IDataset), True)
                ' An edit session is opened only for remote database workspaces, once for all
                ' features. Other workspaces get rows stored without one.
                If ws.Type = esriWorkspaceType.esriRemoteDatabaseWorkspace AndAlso Not bEditing Then
                    wsEdit.StartEditing(False)
                    wsEdit.StartEditOperation()
                    bEditing = True
                End If

                If Not pRow Is Nothing Then
                    While Not pRow Is Nothing
                        Dim newRow As IRow = hucRegionTab.CreateRow
                        newRow.Value(hucOIDFld) = pFeature.OID
                        newRow.Value(hucNameFld) = pFeature.Value(hucNameIdx)
                        ' Area is the cell count times the cell area: a Count of 120 with 900-unit
                        ' cells stores 108000.
                        newRow.Value(aReAreaFld) = pRow.Value(regionCodeTable.FindField("Count")) * cellArea
                        newRow.Value(regionIDFld) = pRow.Value(regionCodeTable.FindField("Value"))
                        newRow.Store()
                        pRowCnt += 1
                        pRow = pRowIter.NextRow
                    End While
                Else
                    'fall back on polygon region table
                    Dim pArea As ESRI.ArcGIS.Geometry.IArea = CType(pFeature.Shape, ESRI.ArcGIS.Geometry.IArea)
                    Dim pCentriod As ESRI.ArcGIS.Geometry.IPoint = pArea.Centroid
                    Dim arrayRegionPoly As IArray = CType(regionGridLayer, ESRI.ArcGIS.Carto.IIdentify).Identify(pCentriod)
                    If arrayRegionPoly IsNot Nothing Then
                        If arrayRegionPoly.Count = 1 Then  'Ok , we can have multiple polygons for the same huc , if they belong to  multiple region , yet just 1 region supported
                            Dim aArea As Double = pArea.Area
                            Dim aObj As IRasterIdentifyObj = arrayRegionPoly.Element(0)
                            If aObj IsNot Nothing Then
                                Dim newRow As IRow = hucRegionTab.CreateRow
                                newRow.Value(hucOIDFld) = pFeature.OID
                                newRow.Value(hucNameFld) = pFeature.Value(hucNameIdx)
                                newRow.Value(aReAreaFld) = aArea
                                newRow.Value(regionIDFld) = aObj.MapTip
                                newRow.Store()
                                pRowCnt += 1
                            End If
                        End If
                    End If
                End If

                pFeature = pCursor.NextFeature
            End While

            ' Edits are saved once, after all features are done. The Catch aborts the operation
            ' and stops editing without saving, so a failure keeps none of the rows stored inside
            ' the session.
            If bEditing Then
                wsEdit.StopEditOperation()
                wsEdit.StopEditing(True)
                bEditing = False
            End If

            PreprocessRegions = 0
        Catch ex As Exception
            PreprocessRegions = 1
            exMessage = ex.Message
            If bEditing Then
                wsEdit.AbortEditOperation()
                wsEdit.StopEditing(False)
            End If
        Finally
            ' Only the feature cursor is released in Finally. The row cursor and workspace are
            ' released after the Try block, which still runs after the Catch because the Catch
            ' does not exit.
            If Not pCursor Is Nothing Then
                Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try
        If Not pRowIter Is Nothing Then
            Marshal.ReleaseComObject(pRowIter)
            pRowIter = Nothing
        End If
        If Not ws Is Nothing Then
            Marshal.ReleaseComObject(ws)
            ws = Nothing
        End If
    End Function

    ''' <summary>
    ''' Makes the grid's cell size, extent and spatial reference, together with an output workspace,
    ''' the default for later raster analysis. It returns Nothing without a message when geoGrid is
    ''' not an IRaster. Because workspace is ByRef, a caller that passes Nothing gets back the
    ''' temporary workspace opened here.
    ''' </summary>
    Public Shared Function SetNewDefaultEnvironment(ByVal geoGrid As IGeoDataset, ByRef exceptionMessage As String, Optional ByRef workspace As IWorkspace = Nothing) As IRasterAnalysisEnvironment
        Try
            '7.1

            If Not TypeOf (geoGrid) Is IRaster Then
                Return Nothing
            End If
            Dim pRstAnaEnv As IRasterAnalysisEnvironment = New RasterAnalysis
            Dim pRstPropes As IRasterProps = geoGrid
            Dim pCellSize As Object = pRstPropes.MeanCellSize.X
            ' A zero mean cell width leaves the cell size setting untouched.
            If pCellSize <> 0 Then
                pRstAnaEnv.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, pCellSize)
            End If
            If workspace Is Nothing Then
                Dim sTempWorkspace As String = GetTempRasterWorkspace()
                workspace = ApConfigWork.pApProgMgr.pUtils.OpenRasterWorkspace(sTempWorkspace)
            End If
            If Not workspace Is Nothing Then
                pRstAnaEnv.OutWorkspace = workspace
            End If

            If Not pRstPropes.Extent Is Nothing Then
                pRstAnaEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, pRstPropes.Extent, geoGrid)
            End If

            If Not pRstPropes.SpatialReference Is Nothing Then
                pRstAnaEnv.OutSpatialReference = pRstPropes.SpatialReference
            End If
            ' The settings take effect only for raster operations created after this call.
            pRstAnaEnv.SetAsNewDefaultEnvironment()
            Return pRstAnaEnv
        Catch ex As Exception
            exceptionMessage = ex.Message & "," & ex.StackTrace
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns a folder path ending in a backslash, named "AH" followed by a fourteen-digit
    ''' year-to-second timestamp. A caller-supplied tempdir must end with a separator, because the
    ''' name is appended directly. Two calls within the same second return the same folder, which
    ''' already exists and is reused. Any exception returns Nothing.
    ''' </summary>
    Public Shared Function GetTempRasterWorkspace(Optional ByVal tempdir As String = "") As String
        Try
            If tempdir = "" Then
                tempdir = System.IO.Path.GetTempPath
            End If
            Dim identiFier As String = Now.ToString("yyyyMMddHHmmss")
            tempdir = tempdir & "AH" & identiFier & "\"
            If Not System.IO.Directory.Exists(tempdir) Then
                System.IO.Directory.CreateDirectory(tempdir)
            End If

            Return tempdir
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
    ''' <summary>
    ''' On Error Resume Next hides every failure, and no return value is ever assigned, so the
    ''' function always yields 0. A new MouseCursor is created when none is passed.
    ''' </summary>
    Public Shared Function UpdateMouseCursor(ByVal iCursorID As Integer, Optional ByVal pMouseCursor As MouseCursor = Nothing) As Integer
        On Error Resume Next
        If pMouseCursor Is Nothing Then pMouseCursor = New MouseCursor()
        pMouseCursor.SetCursor(iCursorID)
    End Function

    Public Shared Sub ReApplySelection(ByVal pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer, ByVal pSelectionSet As ESRI.ArcGIS.Geodatabase.ISelectionSet, Optional ByVal pMap As ESRI.ArcGIS.Carto.IMap = Nothing, Optional ByVal bRefresh As Boolean = False)
        '//Re apply the previous selection set to ensure that feature selection behavior is transparent.

        If pFeatureLayer Is Nothing Then
            Exit Sub
        End If

        ' The layer's selection is replaced by pSelectionSet even when no map is given; the map is
        ' needed only for the refresh.
        CType(pFeatureLayer, IFeatureSelection).SelectionSet = pSelectionSet

        If pMap Is Nothing Then
            Exit Sub
        End If

        '//Update selections on display.
        If bRefresh = True Then
            ' Selection listeners are notified before the view is redrawn, and only when bRefresh
            ' is True.
            CType(pMap, ISelectionEvents).SelectionChanged()
            CType(pMap, IActiveView).Refresh()
        End If


    End Sub


    ''' <summary>
    ''' Get the regional setting of decimal separator and replaces the decimal delimiter if different
    ''' </summary>
    Public Shared Function ParseNumberWithRegionalSettingsDelimiter(ByVal NumbertoParse As String) As String
        ' Conversion happens only when the culture's separator is absent from the input. Under a
        ' "." culture, "3,5" becomes "3.5"; under a "," culture, "3.5" becomes "3,5". Every
        ' occurrence is replaced, so "1,234,5" becomes "1.234.5". Cultures with any other
        ' separator get the text back unchanged.
        Try
            Dim testString As String
            Dim systemDecimalDelimiter As String
            'Get the system default
            systemDecimalDelimiter = System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
            'test the string
            testString = InStr(NumbertoParse, systemDecimalDelimiter)
            'If the system delimiter does not exist then  test for the other delimiter and replace it with the sytem delimiter 
            If testString = 0 Then
                If systemDecimalDelimiter = "." Then

                    If InStr(NumbertoParse, ",") > 0 Then
                        NumbertoParse = Replace(NumbertoParse, ",", systemDecimalDelimiter)
                    End If
                ElseIf systemDecimalDelimiter = "," Then
                    If InStr(NumbertoParse, ".") > 0 Then
                        NumbertoParse = Replace(NumbertoParse, ".", systemDecimalDelimiter)
                    End If
                End If
            End If
        Catch ex As Exception
            Return NumbertoParse
        End Try
        Return NumbertoParse
    End Function

    ''' <summary>
    ''' Members are numbered from 1, so 0 matches no operation.
    ''' </summary>
    Public Enum ApSummarizeOperation
        ApSum = 1
        ApMin = 2
        ApMax = 3
        ApAverage = 4
        ApCount = 5
        ApMedian = 6
        ApMode = 7
        ApStandardDeviation = 8
    End Enum

    ''' <summary>
    ''' Runs cmd with args without the shell and reads all of its standard output. Every "." is
    ''' swapped for the culture's separator before parsing, so output "12.5" under a "," culture
    ''' parses as 12.5. The result is -99999 when parsing fails or any exception occurs, including
    ''' failure to start the process.
    ''' </summary>
    Public Shared Function runPython(ByVal cmd As String, ByVal args As String) As Double
        Dim ret As Double = -99999
        Try
            Dim start As New ProcessStartInfo()
            start.FileName = cmd   'Shell
            start.Arguments = args 'shell argument

            start.UseShellExecute = False
            start.RedirectStandardOutput = True
            start.WindowStyle = ProcessWindowStyle.Hidden
            Using proc As Process = Process.Start(start)

                Using sr As System.IO.StreamReader = proc.StandardOutput
                    Dim str As String = sr.ReadToEnd
                    str = Replace(str, ".", Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    ' The default number style of TryParse accepts leading and trailing
                    ' whitespace, so a trailing newline in the output does not stop the parse.
                    If Not Double.TryParse(str, ret) Then
                        ret = -99999
                    End If
                    ' The converted output is echoed to the console, whether or not it parsed.
                    Console.Write(str)
                End Using
            End Using
        Catch ex As Exception

        End Try
        Return ret
    End Function
#End Region




End Class
