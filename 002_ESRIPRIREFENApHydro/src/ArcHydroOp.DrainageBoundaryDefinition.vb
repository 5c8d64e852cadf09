' Builds drainage boundary lines between drainage area polygons, records which two areas each line
' separates in the drainage connectivity table, and writes the lines with elevations into the
' drainage boundary layer. The one shared function runs as a fixed pipeline. It initializes the
' IsPitted flags and clears earlier boundaries for the areas in scope. It converts the polygons to
' lines, splitting the work into fishnet parts when the input is large, then dissolves the lines
' by their left and right polygon IDs in a temporary file geodatabase. It then assigns HydroIDs,
' fills the connectivity rows and ISINCLUDED, and copies the result to the 3D boundary class. The
' geoprocessor, temporary paths and COM objects are shared across these steps, and the Finally
' block releases them whatever the outcome.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.EditorExt
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Analyst3D
Imports ESRI.PRIREFEN.ApFramework
Imports ESRI.PRIREFEN.ApUniqueIDMgr
Imports System.Windows.Forms
Imports System.IO
Imports System.Math
Imports System.Runtime.InteropServices.Marshal
Imports System.Threading

Partial Public Class ArcHydroOp
#Region "Drainage Area Level Operations"
    ''' <summary>
    ''' Areas in scope are the current selection of the DrainageArea layer, or every area when
    ''' nothing is selected. The result is a success message, a cancellation message, or the
    ''' exception text. After a failed dissolve it is Nothing, with the error in exMessage.
    ''' MaxPolygonToLineInputFeatures sets the size at which fishnet partitioning starts.
    ''' FishNetRowColumnCountDivider is passed to the fishnet builder.
    ''' </summary>
    Public Shared Function DrainageBoundaryDefinition(ByVal apLayers As PRIREFEN.ApFramework.ApLayers, _
       ByVal debug As Integer, _
       ByRef trackcancel As ITrackCancel, _
       ByRef messages As IGPMessages, _
       ByRef exMessage As String, Optional ByVal MaxPolygonToLineInputFeatures As Integer = 800000, _
       Optional ByVal FishNetRowColumnCountDivider As Integer = 500) As String

        ' Cursors and workspaces are declared outside the Try so the Finally block can release
        ' whichever ones are still held after an early return or an exception.
        Dim pCursor As ICursor = Nothing
        Dim pInsertCursor As ICursor = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pUpdateFCursor As IFeatureCursor = Nothing
        Dim pUpdateCursor As ICursor = Nothing
        Dim pBndUpdateCursor As ICursor = Nothing
        Dim pGeoProcessor As GeoProcessor = Nothing
        ' Holds the geoprocessor's AddOutputsToMap value, which is turned off for the temporary
        ' outputs and put back in Finally.
        Dim bOldAddOutput As Boolean
        Dim pWSFromAOI As IWorkspace = Nothing
        Dim pSpRef As ISpatialReference = Nothing
        Dim pWS As IWorkspace = Nothing

        Dim pUtils As New ApUtilsGen

        Dim paramvalues As IVariantArray
        Dim gpResult As IGeoProcessorResult

        ' Start of the whole run; progress messages show time since this point, while dTime is
        ' reset at each stage to time that stage alone.
        Dim dStartTime As Long = DateTime.Now.Ticks

        Try
            Dim gpUtils As IGPUtilities2 = New GPUtilitiesClass
            pGeoProcessor = New GeoProcessor
            bOldAddOutput = pGeoProcessor.AddOutputsToMap

            Dim pDEMRasterLayer As IRasterLayer
            Dim pDEMRaster As IRaster
            Dim pDEMSurface As ISurface
            Dim pRasterBands As IRasterBandCollection

            'layers
            Dim pApLayer As ApLayer
            Dim pFeatureLayer As IFeatureLayer
            Dim pFeatureClass As IFeatureClass
            Dim pFeatureSelection As IFeatureSelection

            'input
            Dim pHydroIDField As ApField

            'Fields
            Dim pIsPittedField As ApField

            'layers
            Dim pBndApLayer As ApLayer
            Dim pBndFeatureLayer As IFeatureLayer
            Dim pBndFeatureClass As IFeatureClass
            Dim pBndTable As ITable

            'Fields
            Dim pBndMinElevField As ApField
            Dim pBndMaxElevField As ApField
            Dim pBndIsIncludedField As ApField
            Dim pBndIsDoneField As ApField
            Dim pBndHydroIDField As ApField

            'layers
            Dim pApTable As ApLayer
            Dim pTable As ITable

            'Fields
            Dim pConnFeatureID_OField As ApField
            Dim pConnFeatureID1Field As ApField
            Dim pConnFeatureID2Field As ApField
            Dim pConnConnectTypeField As ApField

            ' Resolves the three tagged items the pipeline needs: drainage area polygons, boundary
            ' lines and the connectivity table. UpdateFieldsIndex is called on each before any of
            ' their ApField .index values are used for row access later.
            With apLayers
                pApLayer = .GetApLayerByTagName("DrainageArea")
                pFeatureLayer = pApLayer.pLayer
                pFeatureClass = pFeatureLayer.FeatureClass

                pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)

                Dim pDS As IDataset = pFeatureClass

                pFeatureSelection = pFeatureLayer

                pHydroIDField = pApLayer.Fields.GetApFieldByTagName("HYDROID")
                pIsPittedField = pApLayer.Fields.GetApFieldByTagName("ISPITTED")

                'Boundary layers...
                pBndApLayer = .GetApLayerByTagName("DrainageBoundary")
                pBndFeatureLayer = pBndApLayer.pLayer
                pBndFeatureClass = pBndFeatureLayer.FeatureClass

                pBndApLayer.Fields.UpdateFieldsIndex(pBndFeatureClass)

                Dim pBndDS As IDataset = pBndFeatureClass
                pBndTable = pBndFeatureClass

                pBndMinElevField = pBndApLayer.Fields.GetApFieldByTagName("MINELEV")
                pBndMaxElevField = pBndApLayer.Fields.GetApFieldByTagName("MAXELEV")
                pBndIsIncludedField = pBndApLayer.Fields.GetApFieldByTagName("ISINCLUDED")
                pBndIsDoneField = pBndApLayer.Fields.GetApFieldByTagName("ISDONE")
                pBndHydroIDField = pBndApLayer.Fields.GetApFieldByTagName("HYDROID")

                'Drainage connectivity layers...
                pApTable = .GetApLayerByTagName("DrainConn")
                pTable = pApTable.pTable

                pApTable.Fields.UpdateFieldsIndex(pTable)

                pConnFeatureID_OField = pApTable.Fields.GetApFieldByTagName("FEATUREID")
                pConnFeatureID1Field = pApTable.Fields.GetApFieldByTagName("FEATUREID1")
                pConnFeatureID2Field = pApTable.Fields.GetApFieldByTagName("FEATUREID2")
                pConnConnectTypeField = pApTable.Fields.GetApFieldByTagName("CONNECTTYPE")
            End With

            Dim sTempPolyLineFC As String
            Dim bUseSelectedSet As Boolean
            Dim nSelCount As Integer
            Dim fishnetSelIDList As List(Of Integer) = Nothing

            Dim fishNetFC As String

            ' The IsPitted attribute index is created only when absent, and it backs the query
            ' just below.
            If Not ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(pFeatureClass, pIsPittedField.Name & "_Index") Then
                ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(pFeatureClass, pIsPittedField.Name, pIsPittedField.Name & "_Index")
            End If

            'Initialize IsPitted field
            Dim pQueryFilter As IQueryFilter = New QueryFilter
            ' Only the first match matters: the query asks whether any area already has IsPitted
            ' set to 0 or 1.
            pQueryFilter.WhereClause = pIsPittedField.Name & "=0" & " OR " & pIsPittedField.Name & "=1"
            Dim dTime = DateTime.Now.Ticks
            pFeatureCursor = pFeatureClass.Search(pQueryFilter, False)
            Dim pFeature As IFeature = pFeatureCursor.NextFeature
            ' When no area has 0 or 1, for example when the field is entirely null, CalculateField
            ' sets IsPitted to 1 on every area. Later, every boundary next to such an area is then
            ' marked as included.
            If pFeature Is Nothing Then
                If messages IsNot Nothing Then messages.AddMessage("Initializing field " & pIsPittedField.Name & " to 1...")
                paramvalues = New VarArray
                paramvalues.Add(pApLayer.FullDataPathFC)
                paramvalues.Add(pIsPittedField.Name)
                paramvalues.Add("1")
                paramvalues.Add("PYTHON")
                gpResult = pGeoProcessor.Execute("CalculateField_management", paramvalues, trackcancel)
                If messages IsNot Nothing Then messages.AddMessage("After calculating ispitted: dt= " & ApConfigBasic.GetDSMsg(dStartTime, -1, 10000000, "0", "s"))
            End If
            If pFeature IsNot Nothing Then
                ReleaseComObject(pFeature)
                pFeature = Nothing
            End If
            If pFeatureCursor IsNot Nothing Then
                ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If pQueryFilter IsNot Nothing Then
                ReleaseComObject(pQueryFilter)
                pQueryFilter = Nothing
            End If

            dTime = DateTime.Now.Ticks
            'First remove existing boundaries from both the layer, and the table.
            Dim bNoTempToDelete As Boolean
            ' GetTempFileName creates an empty .tmp file with a unique name in the temp folder;
            ' only the name is kept and the file is deleted at once, and the same trick names the
            ' feature dataset and the dissolve output.
            Dim LineFC_GDB_temp As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)
            IO.File.Delete(IO.Path.Combine(IO.Path.GetTempPath, LineFC_GDB_temp & ".tmp"))
            ' Intermediate geoprocessing outputs are kept off the map; the Finally block restores
            ' the earlier setting.
            pGeoProcessor.AddOutputsToMap = False
            Dim tmpGDBFolder As String = RasterHelper.GetTempRasterWorkspace("")
            ' All intermediate feature classes live in AHTemp.gdb under the temporary raster
            ' workspace, inside a feature dataset named sFDS, giving paths of the form
            ' gdb\dataset\name.
            pWSFromAOI = pUtils.Try2OpenOrCreateFileGDB(tmpGDBFolder, "AHTemp.gdb", 0, bNoTempToDelete, Nothing, True)
            Dim sFDS As String = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName)
            IO.File.Delete(IO.Path.Combine(IO.Path.GetTempPath, sFDS & ".tmp"))
            sTempPolyLineFC = pWSFromAOI.PathName & "\" & sFDS & "\" & LineFC_GDB_temp

            ' The temporary feature dataset takes the drainage areas' spatial reference, so the
            ' lines and dissolve output share their coordinate system.
            pSpRef = CType(pFeatureClass, IGeoDataset).SpatialReference

            Dim pFDS As IFeatureDataset
            pFDS = pUtils.GetDatasetByName(0, "", "", sFDS, esriDatasetType.esriDTFeatureDataset, pWSFromAOI)
            If pFDS Is Nothing Then
                Call pUtils.CreateDataset(sFDS, pWSFromAOI, pSpRef)
            End If

            ' A non-empty selection limits every later step to the selected areas; otherwise
            ' nSelCount becomes the full feature count and the whole class is processed.
            bUseSelectedSet = True
            nSelCount = pFeatureSelection.SelectionSet.Count
            If nSelCount = 0 Then
                bUseSelectedSet = False
                nSelCount = pFeatureClass.FeatureCount(Nothing)
            End If
            If messages IsNot Nothing Then messages.AddMessage("Number of drainage area features to process: " & nSelCount)

            'delete all drainage boundary lines that may already exist for the selected sub-basins
            If pTable.RowCount(Nothing) > 0 Then
                ' IDs come from the selection, or from an ID-set selection of all features when
                ' nothing is selected.
                Dim pEnumIDs As IEnumIDs = If(bUseSelectedSet, pFeatureSelection.SelectionSet.IDs, _
                    pFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, CType(pFeatureClass, IDataset).Workspace).IDs)
                pEnumIDs.Reset()
                Dim currentOID As Integer = pEnumIDs.Next
                Dim nDrainageHydroID As Integer
                ' IEnumIDs.Next returns -1 once the IDs are exhausted, which ends the loop.
                While currentOID >= 0
                    nDrainageHydroID = CType(pFeatureClass.GetFeature(currentOID).Value(pHydroIDField.index), Integer)
                    Dim pQueryFilter3 As IQueryFilter = New QueryFilter
                    ' Finds every connectivity row that names this area as FEATUREID1 or
                    ' FEATUREID2, that is, on either side.
                    pQueryFilter3.WhereClause = pConnFeatureID1Field.Name & "=" & nDrainageHydroID & " or " & pConnFeatureID2Field.Name & "=" & nDrainageHydroID
                    Dim pConnCursor As ICursor = pTable.Search(pQueryFilter3, False)
                    Dim pRow As IRow = pConnCursor.NextRow
                    Dim nBndHyID As Integer
                    While Not pRow Is Nothing
                        ' The FEATUREID of each matching row is a boundary HydroID, and every
                        ' boundary feature carrying that HydroID is deleted from the boundary
                        ' layer.
                        nBndHyID = pRow.Value(pConnFeatureID_OField.index)
                        'Delete the relevant region data from the Drainage Boundary table.
                        Dim pQFilter2 As IQueryFilter = New QueryFilter
                        pQFilter2.WhereClause = pBndHydroIDField.Name & "=" & nBndHyID
                        pBndTable.DeleteSearchedRows(pQFilter2)
                        If pQFilter2 IsNot Nothing Then
                            ReleaseComObject(pQFilter2)
                            pQFilter2 = Nothing
                        End If
                        pRow = pConnCursor.NextRow
                    End While

                    ' The matching connectivity rows are deleted only after the cursor over them
                    ' is finished. The filter removes them whatever their CONNECTTYPE.
                    pTable.DeleteSearchedRows(pQueryFilter3)
                    If pConnCursor IsNot Nothing Then
                        ReleaseComObject(pConnCursor)
                        pConnCursor = Nothing
                    End If
                    If pQueryFilter3 IsNot Nothing Then
                        ReleaseComObject(pQueryFilter3)
                        pQueryFilter3 = Nothing
                    End If

                    currentOID = pEnumIDs.Next
                End While
            End If

            'create boundary from selected drainage area features only
            dTime = DateTime.Now.Ticks

            ' selIDList_all gathers the area OIDs processed across all iterations, selsiteIDs maps
            ' iteration number to that part's OID list, and pSelectionSet keeps the user's
            ' selection for restoring afterwards.
            Dim selIDList_all As New List(Of Integer)
            Dim selsiteIDs As Hashtable = New Hashtable
            Dim pSelectionSet As ISelectionSet = pFeatureSelection.SelectionSet
            Dim selIDList_so As New List(Of Integer)

            Dim nIterationCount As Integer = 1
            Dim ni As Integer = 1
            ' With the default of 800000, partitioning starts above 200000 areas. For example,
            ' 250000 areas exceed 800000 / 4 and are split by a fishnet, while 150000 are
            ' processed in one pass.
            If nSelCount > MaxPolygonToLineInputFeatures / 4 Then
                fishNetFC = pWSFromAOI.PathName & "\" & sFDS & "\" & "fishnet"
                selsiteIDs = CreateFishnetForProcessingByPart(fishNetFC, pFeatureLayer, nSelCount, FishNetRowColumnCountDivider, trackcancel, messages, exMessage)
                ' Multiple iterations are used only when the fishnet yields more than one part; a
                ' Nothing or single-entry result leaves one pass over the whole scope.
                If selsiteIDs IsNot Nothing AndAlso selsiteIDs.Count > 1 Then
                    nIterationCount = selsiteIDs.Count
                End If
            End If
            If messages IsNot Nothing Then messages.AddMessage("Number of iterations for PolygonToLine operation: " & nIterationCount & ".")
            For ni = 1 To nIterationCount
                dTime = DateTime.Now.Ticks
                If nIterationCount > 1 Then
                    ' For each part, the layer selection is replaced by that part's OIDs, so the
                    ' polygon-to-line step sees only those areas. AddList takes the count and the
                    ' first element of the array.
                    selIDList_so = ApConfigBasic.HashtableGetValue(selsiteIDs, ni, Nothing, True)
                    If messages IsNot Nothing Then messages.AddMessage("Iteration " & ni & " of " & nIterationCount & ". Processing " & selIDList_so.Count & " feature(s). (dt= " & ApConfigBasic.GetDSMsg(dStartTime, -1, 10000000, "0.0", "s") & ")")
                    pFeatureSelection.Clear()
                    pFeatureSelection.SelectionSet.AddList(selIDList_so.Count, selIDList_so.ToArray()(0))
                    pFeatureSelection.SelectionSet.Refresh()
                Else
                    If messages IsNot Nothing Then
                        If bUseSelectedSet Then
                            messages.AddMessage("Processing " & pFeatureSelection.SelectionSet.Count & " feature(s). (dt= " & ApConfigBasic.GetDSMsg(dStartTime, -1, 10000000, "0.0", "s") & ")")
                        Else
                            messages.AddMessage("Processing " & nSelCount & " feature(s). (dt= " & ApConfigBasic.GetDSMsg(dStartTime, -1, 10000000, "0.0", "s") & ")")
                        End If
                    End If
                End If

                'for a selected set process only the selected features
                If (bUseSelectedSet = False) Then
                    pFeatureLayer = pApLayer.pLayer
                End If
                ' Each iteration writes to the same sTempPolyLineFC path. The dissolve later reads
                ' the LEFT_FID and RIGHT_FID fields from the lines. After the call,
                ' fishnetSelIDList is read as the IDs handled in this pass.
                ApHydroConfig.Polygon2Polyline(pFeatureLayer, sTempPolyLineFC, trackcancel, messages, exMessage, True, fishnetSelIDList)

                ' Only in selection mode are the processed IDs collected; they later restrict
                ' which areas are loaded into the OID lookup tables.
                If bUseSelectedSet Then
                    selIDList_all.AddRange(fishnetSelIDList)
                End If

                ' After each part, the selection is cleared so the next part starts empty. When
                ' there was no original selection, the layer ends with no selection.
                If nIterationCount > 1 Then
                    selIDList_so.Clear()
                    pFeatureSelection.Clear()
                End If
                If messages IsNot Nothing Then messages.AddMessage("PolygonToLine completed. Iteration: " & ni & "(Elapsed Time: " & ApConfigBasic.GetDSMsg(dTime, -1, 10000000, "0.0", "s") & ")")
            Next
            ' Restores the selection object captured before the loop.
            If bUseSelectedSet Then
                pFeatureSelection.SelectionSet = pSelectionSet
            End If

            If messages IsNot Nothing Then messages.AddMessage("PolygonToLine completed.")

            ' Pumps pending UI messages and forces finalizers to release COM wrappers before
            ' checking for cancellation. A cancel returns the message, and the Finally block still
            ' cleans up.
            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Thread.Sleep(10)
            If Not trackcancel Is Nothing Then
                If Not trackcancel.Continue Then
                    exMessage = "Operation cancelled by the user!"
                    Return exMessage
                End If
            End If

            Dim sDissolvedFC As String
            sDissolvedFC = IO.Path.GetFileNameWithoutExtension(IO.Path.GetTempFileName())
            IO.File.Delete(IO.Path.Combine(IO.Path.GetTempPath, sDissolvedFC & ".tmp"))

            sDissolvedFC = pWSFromAOI.PathName & "\" & sFDS & "\" & sDissolvedFC

            If messages IsNot Nothing Then messages.AddMessage("Dissolving boundary line features (dt= " & ApConfigBasic.GetDSMsg(dStartTime, -1, 10000000, "0", "s") & ")")
            dTime = DateTime.Now.Ticks
            paramvalues = New VarArray
            ' Dissolving on LEFT_FID;RIGHT_FID with SINGLE_PART gives one line per connected run
            ' of segments between the same pair of polygons. For example, two areas meeting along
            ' one continuous edge yield one feature, and a separate second contact between them
            ' yields another.
            paramvalues.Add(pWSFromAOI.PathName & "\" & sFDS & "\" & LineFC_GDB_temp)
            paramvalues.Add(sDissolvedFC)
            paramvalues.Add("LEFT_FID;RIGHT_FID")
            paramvalues.Add("")
            paramvalues.Add("SINGLE_PART")
            gpResult = pGeoProcessor.Execute("Dissolve_management", paramvalues, trackcancel)
            ' A MaxSeverity of 2 marks an error; lower severities count as success.
            If gpResult.MaxSeverity < 2 Then
                exMessage = ""
            Else
                ' we have an error severity result of 2
                exMessage = GDBHelper.ReturnGPMessages(gpResult)
                If messages IsNot Nothing Then messages.AddError(2, exMessage)
                ' Exit Function here returns Nothing for the String result while exMessage carries
                ' the geoprocessing messages; the Finally block still runs.
                Exit Function
            End If

            If messages IsNot Nothing Then messages.AddMessage("Dissolve completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(dTime, -1, 10000000, "0.0", "s") & ")")

            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Thread.Sleep(10)
            If Not trackcancel Is Nothing Then
                If Not trackcancel.Continue Then
                    exMessage = "Operation cancelled by the user!"
                    Return exMessage
                End If
            End If

            'add the boundary fields to the dissolved feature class
            GDBHelper.AddFieldToObjectClass(sDissolvedFC, pBndHydroIDField.Name, "LONG", exMessage, False)
            GDBHelper.AddFieldToObjectClass(sDissolvedFC, pBndIsIncludedField.Name, "SHORT", exMessage, False)
            GDBHelper.AddFieldToObjectClass(sDissolvedFC, pBndIsDoneField.Name, "SHORT", exMessage, False)

            'calculate as 0
            dTime = DateTime.Now.Ticks
            If messages IsNot Nothing Then messages.AddMessage("Calculating field " & pBndIsDoneField.Name & ". (dt= " & ApConfigBasic.GetDSMsg(dStartTime, -1, 10000000, "0", "s") & ")")
            dTime = DateTime.Now.Ticks
            ' ISDONE is set to 0 on every dissolved line.
            paramvalues = New VarArray
            paramvalues.Add(sDissolvedFC)
            paramvalues.Add(pBndIsDoneField.Name)
            paramvalues.Add("0")
            paramvalues.Add("PYTHON")
            pGeoProcessor.Execute("CalculateField_management", paramvalues, trackcancel)
            If messages IsNot Nothing Then messages.AddMessage("Calculate field IsDone completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(dTime, -1, 10000000, "0.0", "s") & ")")

            ' Opens the dissolve output and reopens the boundary class from its full data path for
            ' the steps that follow.
            Dim pDrainageBoundaryFC As IFeatureClass = gpUtils.OpenFeatureClassFromString(sDissolvedFC)
            pBndFeatureClass = gpUtils.OpenFeatureClassFromString(pBndApLayer.FullDataPathFC)

            'Add HYDROID into boundary FC as new attribute
            dTime = DateTime.Now.Ticks
            If messages IsNot Nothing Then messages.AddMessage("Assigning HydroIDs to boundary layer(dt= " & ApConfigBasic.GetDSMsg(dStartTime, -1, 10000000, "0", "s") & ")")

            ' GetUniqueIDs fills this array with nFCount new HydroIDs, and element i goes to the
            ' i-th row the update cursor returns.
            Dim hydroIDArray(1) As Double
            Dim first As Integer = Nothing
            pWS = CType(pBndFeatureClass, IDataset).Workspace

            Dim nFCount As Integer
            nFCount = pDrainageBoundaryFC.FeatureCount(Nothing)

            Dim pUIDGen As ApUIDGen = Nothing
            If pUIDGen Is Nothing Then
                pUIDGen = New ApUIDGen
            End If

            If pUIDGen IsNot Nothing Then
                'Create the HydroID tables if not there
                CreateUniqueIdTables(pWS, ApConfigWork.C_HYDROIDTABLENAME, ApConfigWork.C_LAYERKEYTABLENAME, _
                                     "LAYERKEY", "LASTID", "LAYERNAME", "IDNAME", "IDFLDNAME", "", "", Nothing)

                'gets an array of new HydroIDs based on the number of rows (nFCount)
                pUIDGen.GetUniqueIDs(pBndApLayer.Name, pBndFeatureClass, nFCount, hydroIDArray, "HYDROID", "", "")
            End If

            If first = Nothing Then
                first = hydroIDArray(0)
            End If

            Dim last As Integer
            last = Round(hydroIDArray(nFCount - 1))
            Dim addFC As ITable
            Dim pHydroIDsField_int As Integer
            addFC = pDrainageBoundaryFC
            pHydroIDsField_int = addFC.FindField("HYDROID")
            ' The HydroIDs are written inside an edit session opened on the dissolved class and
            ' closed after the update loop.
            gpUtils.SetupEditSession(CType(addFC, IClass))

            pUpdateCursor = addFC.Update(Nothing, False)
            Dim savedRow As IRow
            Dim currentID As Integer
            Dim hydroid As Integer
            'Add HydroID into the feature attributes
            savedRow = pUpdateCursor.NextRow
            currentID = -1
            ' currentID starts at -1 and is incremented before use, so with 3 rows the cursor
            ' takes array elements 0, 1 and 2 in turn; Round turns each Double into a whole
            ' number.
            Do Until savedRow Is Nothing
                currentID += 1
                hydroid = Round(hydroIDArray(currentID))
                savedRow.Value(pHydroIDsField_int) = hydroid
                pUpdateCursor.UpdateRow(savedRow)
                savedRow = pUpdateCursor.NextRow
            Loop

            gpUtils.CleanupEditSession(False)

            If pUpdateCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pUpdateCursor)
                pUpdateCursor = Nothing
            End If

            If messages IsNot Nothing Then messages.AddMessage("HydroIDs assigned (Elapsed time= " & ApConfigBasic.GetDSMsg(dTime, -1, 10000000, "0", "s") & ")")
            '-----------------------------------------
            'DEM layer for Z unit conversion...
            pDEMRasterLayer = apLayers.GetApLayerByTagName("DEM").pLayer

            'Get the raster from the IRasterLayer interface of the raster layer
            pDEMRaster = pDEMRasterLayer.Raster
            Dim pDEMGeoDataSet As IGeoDataset = pDEMRaster

            Dim rasterSurface As RasterSurfaceClass = New RasterSurfaceClass
            pRasterBands = pDEMRaster
            rasterSurface.RasterBand = pRasterBands.Item(0)
            pDEMSurface = rasterSurface

            Dim dZVFactor As Double
            ' The Z factor converts DEM elevation units. Any non-empty exMessage after the call is
            ' reported as a warning, and 1 is used instead.
            dZVFactor = GDBHelper.ReturnZUnitFactorGP(pDEMGeoDataSet, messages, exMessage)
            If exMessage <> "" Then
                If messages IsNot Nothing Then messages.AddMessage(exMessage)
                If messages IsNot Nothing Then messages.AddWarning("Could not obtain Z factor from projection. Using a factor of 1 instead!")
                dZVFactor = 1
            End If
            Dim bndIsDoneField_int As Long
            Dim bndMinField_int_3D As Long
            Dim bndMaxField_int_3D As Long
            Dim bndIsIncludedField_int As Long

            'Add drainage boundary fields...
            bndIsDoneField_int = pBndFeatureClass.FindField(pBndIsDoneField.Name)
            bndIsIncludedField_int = pBndFeatureClass.FindField(pBndIsIncludedField.Name)
            bndMinField_int_3D = pBndFeatureClass.FindField(pBndMinElevField.Name)
            bndMaxField_int_3D = pBndFeatureClass.FindField(pBndMaxElevField.Name)

            If bndMinField_int_3D = -1 Then
                GDBHelper.AddFieldGP(pBndApLayer, "MINELEV", exMessage)
                bndMinField_int_3D = pBndFeatureClass.FindField(pBndMinElevField.Name)
            End If

            If bndMaxField_int_3D = -1 Then
                GDBHelper.AddFieldGP(pBndApLayer, "MAXELEV", exMessage)
                bndMaxField_int_3D = pBndFeatureClass.FindField(pBndMaxElevField.Name)
            End If

            If bndIsIncludedField_int = -1 Then
                GDBHelper.AddFieldGP(pBndApLayer, "ISINCLUDED", exMessage)
                bndIsIncludedField_int = pBndFeatureClass.FindField(pBndIsIncludedField.Name)
            End If

            If bndIsDoneField_int = -1 Then
                GDBHelper.AddFieldGP(pBndApLayer, "ISDONE", exMessage)
                bndIsDoneField_int = pBndFeatureClass.FindField(pBndIsDoneField.Name)
            End If

            ' Reopening the class after the geoprocessing additions makes the field lookups read
            ' the current schema. The MINELEV and MAXELEV indexes from this second pass are the
            ' ones handed to the 3D copy.
            pBndFeatureClass = gpUtils.OpenFeatureClassFromString(pBndApLayer.FullDataPathFC)

            Dim bndIsDoneField_int_str As Long
            Dim bndIsIncludedField_int_str As Long

            'Add drainage boundary fields...
            bndIsDoneField_int_str = pBndFeatureClass.FindField(pBndIsDoneField.Name)
            bndIsIncludedField_int_str = pBndFeatureClass.FindField(pBndIsIncludedField.Name)
            bndMinField_int_3D = pBndFeatureClass.FindField(pBndMinElevField.Name)
            bndMaxField_int_3D = pBndFeatureClass.FindField(pBndMaxElevField.Name)

            If bndMinField_int_3D = -1 Then
                GDBHelper.AddFieldGP(pBndApLayer, "MINELEV", exMessage)
                bndMinField_int_3D = pBndFeatureClass.FindField(pBndMinElevField.Name)
            End If

            If bndMaxField_int_3D = -1 Then
                GDBHelper.AddFieldGP(pBndApLayer, "MAXELEV", exMessage)
                bndMaxField_int_3D = pBndFeatureClass.FindField(pBndMaxElevField.Name)
            End If

            If bndIsIncludedField_int_str = -1 Then
                GDBHelper.AddFieldGP(pBndApLayer, "ISINCLUDED", exMessage)
                bndIsIncludedField_int_str = pBndFeatureClass.FindField(pBndIsIncludedField.Name)
            End If

            If bndIsDoneField_int_str = -1 Then
                GDBHelper.AddFieldGP(pBndApLayer, "ISDONE", exMessage)
                bndIsDoneField_int_str = pBndFeatureClass.FindField(pBndIsDoneField.Name)
            End If

            Dim pDrainAreaIsPittedFld, pDrainAreaHydroIDFld As Integer
            ' Positions of HydroID and IsPitted in the drainage area class, used to fill the
            ' lookup tables below.
            pDrainAreaHydroIDFld = pFeatureClass.FindField(pHydroIDField.Name)
            pDrainAreaIsPittedFld = pFeatureClass.FindField(pIsPittedField.Name)

            'Loop through the selected/cursor set
            If bUseSelectedSet Then
                If selIDList_all IsNot Nothing Then
                    pFeatureCursor = pFeatureClass.GetFeatures(selIDList_all.ToArray(), False)
                End If
            Else
                pFeatureCursor = pFeatureClass.Search(Nothing, False)
            End If

            'HydroID and IsPitted values of the drainage areas by their OID (LEFT_FID / RIGHT_FID)
            Dim htLeftFeats As Hashtable = New Hashtable
            Dim htIspitted As Hashtable = New Hashtable
            If pFeatureCursor IsNot Nothing Then
                pFeature = pFeatureCursor.NextFeature
                While Not pFeature Is Nothing
                    ApConfigBasic.HashtableAddValue(htLeftFeats, CType(pFeature.OID, Object), pFeature.Value(pDrainAreaHydroIDFld), False)
                    ApConfigBasic.HashtableAddValue(htIspitted, CType(pFeature.OID, Object), pFeature.Value(pDrainAreaIsPittedFld), False)
                    pFeature = pFeatureCursor.NextFeature
                End While
            End If
            If pFeatureCursor IsNot Nothing Then
                ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            Dim selHashTable_int As Object
            Dim selHashTable_int2 As Object
            '===========================================
            'Fix the issue of ARCMAP freezing during and after execution of processing
            Dim pStepProgressor As IStepProgressor = Nothing
            ' trackcancel is cast to IStepProgressor to drive a progress bar. If the cast throws,
            ' the exception is swallowed, pStepProgressor stays Nothing, and progress updates are
            ' skipped.
            Try
                If trackcancel IsNot Nothing Then
                    pStepProgressor = trackcancel
                End If
            Catch ex As Exception

            End Try

            '===========================================
            dTime = DateTime.Now.Ticks
            If messages IsNot Nothing Then messages.AddMessage("Assigning FeatureID1 and FeatureID2 (dt= " & ApConfigBasic.GetDSMsg(dStartTime, -1, 10000000, "0", "s") & ")")

            Dim nBndFCount As Long = addFC.RowCount(Nothing)

            Dim nStepValue As Integer
            If pStepProgressor IsNot Nothing Then
                pStepProgressor.MinRange = 0
                pStepProgressor.MaxRange = nBndFCount
                pStepProgressor.Message = "Assigning FeatureID1 and FeatureID2"
                pStepProgressor.Position = 0
                ' The bar advances in about 100 steps. For example, 45000 boundaries step every
                ' 450 rows, while 60 give Round(0.6) = 1. Counts under 50 round to 0 and are
                ' raised to 1.
                nStepValue = Round(nBndFCount / 100)
                If nStepValue < 1 Then nStepValue = 1
                pStepProgressor.Show()
            End If

            ' An edit session is opened on the dissolved class. The connectivity insert cursor is
            ' buffered, and its single row buffer is reused for every insert, each time with all
            ' four fields set again.
            gpUtils.SetupEditSession(CType(pDrainageBoundaryFC, IClass))
            pInsertCursor = pTable.Insert(True)
            Dim pInsertRowBuffer As IRowBuffer
            pInsertRowBuffer = pTable.CreateRowBuffer
            Dim valueID1 As Object
            Dim valueID2 As Object
            Dim valueIID_0 As Object
            Dim valueIspitted As Object
            Dim valueLeftFID As Object
            Dim valueRightFID As Object

            'Update cursor for Boundaries
            pBndUpdateCursor = addFC.Update(Nothing, False)
            Dim pUpdateRowM As IRow

            Dim idxLeftFID As Long
            Dim idxRightFID As Long
            Dim idxHydroIDFld As Integer
            Dim idxIsIncludedFld As Integer

            pUpdateRowM = pBndUpdateCursor.NextRow
            idxLeftFID = addFC.FindField("LEFT_FID")
            idxRightFID = addFC.FindField("RIGHT_FID")
            idxHydroIDFld = addFC.FindField(pBndHydroIDField.Name)
            idxIsIncludedFld = addFC.FindField(pBndIsIncludedField.Name)

            If messages IsNot Nothing Then messages.AddMessage("Processing " & nBndFCount & " Drainage Boundary feature(s)...(dt= " & ApConfigBasic.GetDSMsg(dStartTime, -1, 10000000, "0", "s") & ")")
            Dim ncount As Integer = 0
            Dim nBuffSourceId_nullcntr As Long = 0
            'Cycles through the Drainage Boundary Features
            Do Until pUpdateRowM Is Nothing
                ncount += 1
                valueIID_0 = pUpdateRowM.Value(idxHydroIDFld)

                valueLeftFID = pUpdateRowM.Value(CType(idxLeftFID, Integer))
                valueRightFID = pUpdateRowM.Value(CType(idxRightFID, Integer))

                ' Defaults for each line: -1 stands for no area on that side, used when the FID is
                ' null or -1, and 0 means not included.
                valueID1 = -1
                valueID2 = -1
                valueIspitted = 0
                selHashTable_int = Nothing
                selHashTable_int2 = Nothing

                ' A non-null LEFT_FID other than -1 is turned into the left area's HydroID and
                ' IsPitted through the OID tables; the right side is handled the same way.
                If Not IsDBNull(valueLeftFID) Then
                    If CType(valueLeftFID, Integer) <> -1 Then
                        valueID1 = ApConfigBasic.HashtableGetValue(htLeftFeats, valueLeftFID, Nothing, True)
                        selHashTable_int = ApConfigBasic.HashtableGetValue(htIspitted, valueLeftFID, Nothing, True)
                    End If
                End If
                If Not IsDBNull(valueRightFID) Then
                    If CType(valueRightFID, Integer) <> -1 Then
                        valueID2 = ApConfigBasic.HashtableGetValue(htLeftFeats, valueRightFID, Nothing, True)
                        selHashTable_int2 = ApConfigBasic.HashtableGetValue(htIspitted, valueRightFID, Nothing, True)
                    End If
                End If
                'a boundary is included if a drainage area on either side is pitted
                If Not IsDBNull(selHashTable_int) Then
                    If CType(selHashTable_int, Integer) = 1 Then
                        valueIspitted = 1
                    End If
                End If
                If valueIspitted = 0 Then
                    If Not IsDBNull(selHashTable_int2) Then
                        If CType(selHashTable_int2, Integer) = 1 Then
                            valueIspitted = 1
                        End If
                    End If
                End If
                ' Each line becomes one Boundary connectivity row. For example, a line with
                ' HydroID 5001 between areas with HydroIDs 300 and 301 stores 5001 / 300 / 301,
                ' and a line on the outer edge stores -1 as FEATUREID2.
                pInsertRowBuffer.Value(pConnFeatureID_OField.index) = valueIID_0
                pInsertRowBuffer.Value(pConnFeatureID1Field.index) = valueID1
                pInsertRowBuffer.Value(pConnFeatureID2Field.index) = valueID2
                pInsertRowBuffer.Value(pConnConnectTypeField.index) = "Boundary"
                pInsertCursor.InsertRow(pInsertRowBuffer)

                ' ISINCLUDED is written to the temporary dissolved line and reaches the boundary
                ' layer only through the later 3D copy.
                pUpdateRowM.Value(idxIsIncludedFld) = valueIspitted
                pBndUpdateCursor.UpdateRow(pUpdateRowM)

                ' Buffered inserts are held until flushed, so the buffer is written every 2500
                ' rows and memory is collected then, keeping its growth bounded on large inputs.
                nBuffSourceId_nullcntr += 1
                If nBuffSourceId_nullcntr = 2500 Then
                    pInsertCursor.Flush()
                    Application.DoEvents()
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    nBuffSourceId_nullcntr = 0
                End If
                '======================
                If pStepProgressor IsNot Nothing Then
                    ' With nStepValue 450, the bar steps at rows 450, 900 and so on.
                    If ncount Mod nStepValue = 0 Then pStepProgressor.Step()
                End If
                '=================================
                If ncount Mod 100000 = 0 Then
                    If messages IsNot Nothing Then messages.AddMessage(ncount & " records processed...")
                End If
                pUpdateRowM = pBndUpdateCursor.NextRow
            Loop

            ' Writes rows still in the buffer. For example, 6200 lines are flushed at 2500 and
            ' 5000, and the last 1200 are written here.
            pInsertCursor.Flush()
            If pStepProgressor IsNot Nothing Then
                pStepProgressor.Hide()
            End If
            gpUtils.CleanupEditSession(False)
            If messages IsNot Nothing Then messages.AddMessage("Assign FeatureID1 and FeatureID2 completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(dTime, -1, 10000000, "0.0", "s") & ")")

            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()

            ' The cursors and row buffer are released here so the edit session's objects are freed
            ' before the copy; the Finally block only releases what is still set.
            If pBndUpdateCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pBndUpdateCursor)
                pBndUpdateCursor = Nothing
            End If

            If pInsertCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInsertCursor)
                pInsertCursor = Nothing
            End If

            If pInsertRowBuffer IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInsertRowBuffer)
                pInsertRowBuffer = Nothing
            End If
            'FINALLY COPY the 2D features from temporary work layer to the 3D layer provided
            If messages IsNot Nothing Then messages.AddMessage("Copying 2D to 3D features (dt= " & ApConfigBasic.GetDSMsg(dStartTime, -1, 10000000, "0", "s") & ")")
            dTime = DateTime.Now.Ticks

            ' The dissolved lines, the DEM surface and layer, and the Z factor go to
            ' Copy2DFeaturesTo3D together with the MINELEV and MAXELEV field positions. A
            ' non-empty exMessage afterwards aborts the run with an error.
            Call GDBHelper.Copy2DFeaturesTo3D(pDrainageBoundaryFC, pBndFeatureClass, pDEMSurface, pDEMRasterLayer, dZVFactor, trackcancel, exMessage, _
                                              bndMinField_int_3D, bndMaxField_int_3D)
            If exMessage <> "" Then
                If messages IsNot Nothing Then messages.AddError(2, exMessage)
                Return exMessage
            End If
            If messages IsNot Nothing Then messages.AddMessage("Copy2DFeaturesTo3D completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(dTime, -1, 10000000, "0.0", "s") & ")")

            Application.DoEvents()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            Thread.Sleep(10)

            'Add attribute index on the HydroID of the drainage boundary feature class
            If Not ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(pBndFeatureClass, pBndHydroIDField.Name & "_Index") Then
                ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(pBndFeatureClass, pBndHydroIDField.Name, pBndHydroIDField.Name & "_Index")
            End If

            If messages IsNot Nothing Then messages.AddMessage("Adding Spatial Index. (dt= " & ApConfigBasic.GetDSMsg(dStartTime, -1, 10000000, "0", "s") & ")")
            dTime = DateTime.Now.Ticks
            ' AddSpatialIndex runs on the boundary layer with "0" for each of its three grid size
            ' arguments.
            paramvalues = New VarArray
            paramvalues.Add(pBndFeatureLayer)
            paramvalues.Add("0")
            paramvalues.Add("0")
            paramvalues.Add("0")
            pGeoProcessor.Execute("AddSpatialIndex_management", paramvalues, trackcancel)
            If messages IsNot Nothing Then messages.AddMessage("Add spatial index completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(dTime, -1, 10000000, "0.0", "s") & ")")

            'delete temporary FC
            If sTempPolyLineFC <> "" Then
                Try
                    paramvalues = New VarArray
                    paramvalues.Add(sTempPolyLineFC)
                    pGeoProcessor.Execute("Delete_management", paramvalues, Nothing)
                Catch ex As Exception
                End Try
            End If
            ' fishNetFC is Nothing when no fishnet was built; in VB a Nothing string compares
            ' equal to "", so its deletion is skipped.
            If fishNetFC <> "" Then
                Try
                    paramvalues = New VarArray
                    paramvalues.Add(fishNetFC)
                    pGeoProcessor.Execute("Delete_management", paramvalues, Nothing)
                Catch ex As Exception
                End Try
            End If
            If sDissolvedFC <> "" Then
                Try
                    paramvalues = New VarArray
                    paramvalues.Add(sDissolvedFC)
                    pGeoProcessor.Execute("Delete_management", paramvalues, Nothing)
                Catch ex As Exception
                End Try

                ' The feature dataset is deleted after the classes inside it, and only within the
                ' dissolve branch.
                Try
                    paramvalues = New VarArray
                    paramvalues.Add(pWSFromAOI.PathName & "\" & sFDS)
                    pGeoProcessor.Execute("Delete_management", paramvalues, Nothing)
                Catch ex As Exception
                End Try
            End If

            Return "Drainage Boundary Definition computed successfully!"
        Catch ex As Exception
            exMessage = ex.ToString
            Return (ex.ToString)
        Finally
            ' Whether the run succeeds, is cancelled, fails at dissolve or throws, this restores
            ' the map-output setting, releases any COM objects still held, removes temporary files
            ' and forces a collection.
            If pGeoProcessor IsNot Nothing Then
                pGeoProcessor.AddOutputsToMap = bOldAddOutput
            End If
            If Not pCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            If Not pInsertCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pInsertCursor)
                pInsertCursor = Nothing
            End If
            If pFeatureCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If pUpdateFCursor IsNot Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pUpdateFCursor)
                pUpdateFCursor = Nothing
            End If
            'remove all unwanted files
            pUtils.Try2RemoveTempFiles("", "")
            If pWSFromAOI IsNot Nothing Then
                pUtils.Try2RemoveTempFiles(pWSFromAOI.PathName, "AHTemp")
            End If

            If Not pWSFromAOI Is Nothing Then
                ReleaseComObject(pWSFromAOI)
                pWSFromAOI = Nothing
            End If
            If Not pBndUpdateCursor Is Nothing Then
                ReleaseComObject(pBndUpdateCursor)
                pBndUpdateCursor = Nothing
            End If
            If Not pSpRef Is Nothing Then
                ReleaseComObject(pSpRef)
                pSpRef = Nothing
            End If
            If Not pUpdateCursor Is Nothing Then
                ReleaseComObject(pUpdateCursor)
                pUpdateCursor = Nothing
            End If
            If Not pWS Is Nothing Then
                ReleaseComObject(pWS)
                pWS = Nothing
            End If
            Application.DoEvents()
            GC.Collect() 'GIS programming Handbook Tip 32
            GC.WaitForPendingFinalizers()
        End Try

    End Function

#End Region

End Class
