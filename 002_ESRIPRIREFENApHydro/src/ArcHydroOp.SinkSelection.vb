' Flags deranged polygons as sinks, removes duplicate stream lines and rasterizes Green-Ampt soil
' and land-use parameters, as three independent shared functions of ArcHydroOp. SinkSelection
' builds a where clause from threshold arguments and drives geoprocessing tools (MakeFeatureLayer,
' CalculateField, Delete) through a temporary view to set the ISSINK attribute.
' CleanUpStreamFeatures scans a stream feature class, groups features by grid code value and
' deletes every line in a group except the longest. GreenAmptRasters joins soil and land-use
' lookup tables to the soil/land-use polygon layer and converts joined attributes to rasters at
' the DEM's mean cell size. Each function reports progress through the optional IGPMessages and,
' on an exception, stores the exception text in exMessage and returns it.
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Framework
Imports ESRI.PRIREFEN.ApFramework

Partial Public Class ArcHydroOp


#Region "checked"


    ''' <summary>
    ''' Returns the success text or, on failure, the exception text. A threshold of exactly zero is
    ''' ignored, and any nonzero threshold adds a strict greater-than condition on its field. Only
    ''' polygons whose ISSINK is 0 or Null can be set to 1.
    ''' </summary>
    Public Shared Function SinkSelection(ByVal apLayers As ApLayers, ByVal overwrite As Boolean, ByVal debug As Integer, ByVal depthMin As Double, ByVal areaMin As Double, ByVal volumeMin As Double, ByVal drainAreaMin As Double, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String
        Dim pUpdateFCursor As IFeatureCursor = Nothing
        Dim pGPUtils2 As IGPUtilities2
        Dim pGeoProcessor As IGeoProcessor
        Dim pAddOutputsToMap As Boolean
        ' Holds the name of the temporary view that currently exists, so the Finally block can
        ' delete it if an exception interrupts the steps. It is set back to Nothing right after
        ' each explicit delete.
        Dim pTempView As String = Nothing

        Dim Utils As New ApUtilsGen
        Try
            pGPUtils2 = New GPUtilities

            'deranged polygons
            Dim derangedLayer As ApLayer = apLayers.GetApLayerByTagName("DerangedPoly")
            Dim pFeatLayer As IFeatureLayer = derangedLayer.pLayer
            Dim pFeatClass As IFeatureClass = pFeatLayer.FeatureClass

            'update fields index
            derangedLayer.Fields.UpdateFieldsIndex(pFeatClass)
            Dim fldIssink As ApField = derangedLayer.Fields.GetApFieldByTagName("ISSINK")
            Dim IssinkIndex As Long = fldIssink.index
            Dim fldFillDepth As ApField = derangedLayer.Fields.GetApFieldByTagName("FILLDEPTH")
            Dim FillDepthIndex As Long = fldFillDepth.index
            Dim fldFillarea As ApField = derangedLayer.Fields.GetApFieldByTagName("FILLAREA")
            Dim FillareaIndex As Long = fldFillarea.index
            Dim fldFillVolume As ApField = derangedLayer.Fields.GetApFieldByTagName("FILLVOLUME")
            Dim FillVolumeIndex As Long = fldFillVolume.index
            Dim fldDrainArea As ApField = derangedLayer.Fields.GetApFieldByTagName("DRAINAREA")
            Dim DrainAreaIndex As Long = fldDrainArea.index

            pGeoProcessor = New GeoProcessor
            ' Saves the geoprocessor's AddOutputsToMap setting and turns it off so the temporary
            ' views are not added to the map. The Finally block restores the saved value.
            pAddOutputsToMap = pGeoProcessor.AddOutputsToMap
            pGeoProcessor.AddOutputsToMap = False

            'reset 'IsSink' value if overwrite
            Dim pVarArray As IVariantArray
            ' With overwrite, every polygon already flagged (1) or Null is reset to 0 first, so
            ' the selection below re-evaluates all polygons. Without it, polygons already at 1
            ' keep that value even if they no longer meet the current thresholds.
            If overwrite Then

                If Not (messages Is Nothing) Then messages.AddMessage("Making feature layer to reset IsSink to 0...")
                pTempView = pFeatLayer.Name & "_mainview"
                pVarArray = New VarArray
                pVarArray.Add(pFeatLayer)
                pVarArray.Add(pFeatLayer.Name & "_mainview")
                pVarArray.Add(fldIssink.Name & " = 1 or " & fldIssink.Name & " is Null")
                ' Creates a view holding only the polygons to reset, because CalculateField writes
                ' to every row of its input view.
                pGeoProcessor.Execute("MakeFeatureLayer_management", pVarArray, trackcancel)

                If Not (messages Is Nothing) Then messages.AddMessage("Resetting IsSink attribute to 0...")
                pVarArray = New VarArray
                pVarArray.Add(pFeatLayer.Name & "_mainview")
                pVarArray.Add(fldIssink.Name)
                pVarArray.Add(0)
                ' The constant 0 is evaluated as a Python expression, so every row in the view
                ' gets 0.
                pVarArray.Add("PYTHON")
                pGeoProcessor.Execute("CalculateField_management", pVarArray, trackcancel)

                If Not (messages Is Nothing) Then messages.AddMessage("Deleting Deranged Polygon View")
                pVarArray = New VarArray
                pVarArray.Add(pFeatLayer.Name & "_mainview")
                pGeoProcessor.Execute("Delete_management", pVarArray, Nothing)
                pTempView = Nothing
            End If

            'sink selection
            Dim pQueryFilter As IQueryFilter = New QueryFilter
            ' The first nonzero threshold starts the clause, and later ones are appended with AND.
            ' Invariant culture keeps the decimal point a period whatever the system locale.
            ' Example: depthMin 0.5, areaMin 0, volumeMin 100, drainAreaMin 0 gives "FILLDEPTH >
            ' 0.5 AND FILLVOLUME > 100", using the configured field names.
            If Not (depthMin = 0) Then
                pQueryFilter.WhereClause = fldFillDepth.Name & " > " & depthMin.ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            If Not (areaMin = 0) Then
                If pQueryFilter.WhereClause = "" Then
                    pQueryFilter.WhereClause = fldFillarea.Name & " > " & areaMin.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    pQueryFilter.WhereClause = pQueryFilter.WhereClause + " AND " + fldFillarea.Name + " > " & areaMin.ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If
            If Not (volumeMin = 0) Then
                If pQueryFilter.WhereClause = "" Then
                    pQueryFilter.WhereClause = fldFillVolume.Name & " > " & volumeMin.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    pQueryFilter.WhereClause = pQueryFilter.WhereClause + " AND " + fldFillVolume.Name + " > " & volumeMin.ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If
            If Not (drainAreaMin = 0) Then
                If pQueryFilter.WhereClause = "" Then
                    pQueryFilter.WhereClause = fldDrainArea.Name & " > " & drainAreaMin.ToString(System.Globalization.CultureInfo.InvariantCulture)
                Else
                    pQueryFilter.WhereClause = pQueryFilter.WhereClause + " AND " + fldDrainArea.Name + " > " & drainAreaMin.ToString(System.Globalization.CultureInfo.InvariantCulture)
                End If
            End If

            ' Prepends the unflagged-polygon condition in parentheses, because OR binds looser
            ' than AND. Example: "(ISSINK = 0 OR ISSINK is Null) AND FILLDEPTH > 0.5". With all
            ' four thresholds zero, every unflagged polygon is flagged as a sink.
            If pQueryFilter.WhereClause = "" Then
                pQueryFilter.WhereClause = fldIssink.Name & " = 0 OR " & fldIssink.Name & " is Null"
            Else
                pQueryFilter.WhereClause = "(" & fldIssink.Name & " = 0 OR " & fldIssink.Name & " is Null) AND " + pQueryFilter.WhereClause
            End If

            If Not (messages Is Nothing) Then messages.AddMessage("Making feature layer to update IsSink...")
            ' Uses a view name distinct from the reset view ("_mainview1" against "_mainview"), so
            ' a leftover reset view cannot collide with this one.
            pTempView = pFeatLayer.Name & "_mainview1"
            pVarArray = New VarArray
            pVarArray.Add(pFeatLayer)
            pVarArray.Add(pFeatLayer.Name & "_mainview1")
            pVarArray.Add(pQueryFilter.WhereClause)
            pGeoProcessor.Execute("MakeFeatureLayer_management", pVarArray, trackcancel)

            If Not (messages Is Nothing) Then messages.AddMessage("Populating IsSink attribute...")
            pVarArray = New VarArray
            pVarArray.Add(pFeatLayer.Name & "_mainview1")
            pVarArray.Add(fldIssink.Name)
            ' Only rows in the filtered view get 1, and polygons outside the selection keep their
            ' current value.
            pVarArray.Add(1)
            pVarArray.Add("PYTHON")
            pGeoProcessor.Execute("CalculateField_management", pVarArray, trackcancel)

            If Not (messages Is Nothing) Then messages.AddMessage("Deleting Deranged Polygon View")
            pVarArray = New VarArray
            pVarArray.Add(pFeatLayer.Name & "_mainview1")
            pGeoProcessor.Execute("Delete_management", pVarArray, Nothing)
            pTempView = Nothing

            If Not (messages Is Nothing) Then messages.AddMessage("Sink Selection operation successfully completed!")
            Return "Sink Selection operation successfully completed!"

        Catch ex As Exception
            ' Callers can tell failure from success only by comparing the returned text with the
            ' success message.
            exMessage = ex.ToString
            Return exMessage
        Finally
            If Not pUpdateFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pUpdateFCursor)
                pUpdateFCursor = Nothing
            End If
            ' pTempView is non-null here only when an exception came between creating a view and
            ' deleting it. Errors from this cleanup delete are swallowed so the function's return
            ' value stands.
            If Not pGeoProcessor Is Nothing AndAlso Not pTempView Is Nothing Then
                Try
                    Dim pDelArray As IVariantArray = New VarArray
                    pDelArray.Add(pTempView)
                    pGeoProcessor.Execute("Delete_management", pDelArray, Nothing)
                Catch
                End Try
            End If
            ' Restores the AddOutputsToMap value saved before the views were created.
            If Not pGeoProcessor Is Nothing Then pGeoProcessor.AddOutputsToMap = pAddOutputsToMap
        End Try

    End Function

    ''' <summary>
    ''' For each grid code value carried by more than one feature, keeps the feature with the
    ''' longest shape and deletes the rest. Returns the message text when the field is missing or
    ''' the user cancels, and the exception text on failure.
    ''' </summary>
    Public Shared Function CleanUpStreamFeatures(ByVal streamFeatureClass As IFeatureClass, ByVal gridcodeFieldName As String, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim pGPUtils2 As IGPUtilities2 = New GPUtilities

        Dim pQueryFilter As IQueryFilter
        Dim pDupFCursor As IFeatureCursor = Nothing
        Dim pFCursor As IFeatureCursor = Nothing

        Dim pStartTicks As Long = DateTime.Now.Ticks
        Try

            ' DeleteOIDList gathers the features to remove. CheckedOIDList holds the kept survivor
            ' of each processed group. Together they let the outer loop skip every member of a
            ' group that is already handled, through linear Contains lookups.
            Dim DeleteOIDList As List(Of Integer) = New List(Of Integer)
            Dim CheckedOIDList As List(Of Integer) = New List(Of Integer)

            If Not (messages Is Nothing) Then messages.AddMessage("Cleaning stream features...")
            Dim pFeature As IFeature
            Dim FeatureCount As Long
            Dim cnt As Long

            pQueryFilter = New QueryFilter
            Dim valuefldIndex, IndexFieldIndex As Long
            Dim curValue As Long
            Dim pDupFeature, pDupFeatureKeep As IFeature
            Dim pDupCurve, pStreamCurve As ICurve
            Dim pLen As Double
            Dim pcurveCount As Long
            Dim testStartTicks As Long

            ' An attribute index named after the grid code field plus "_Index" is added when
            ' absent, which speeds the FeatureCount and Search query issued for every unprocessed
            ' feature.
            Dim IndexFieldName As String = gridcodeFieldName + "_Index"
            If Not ApConfigWork.pApProgMgr.pUtils.FieldIndexExists(streamFeatureClass, IndexFieldName) Then
                testStartTicks = DateTime.Now.Ticks
                ApConfigWork.pApProgMgr.pUtils.AddFieldIndex(streamFeatureClass, gridcodeFieldName, IndexFieldName)
                ' Bit 1 of ProgDebugLevel turns on the timing messages in this function.
                If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) Then
                    messages.AddMessage("Adding Index to " & streamFeatureClass.AliasName & " on " & gridcodeFieldName & " dt=" & ApConfigBasic.GetDSMsg(testStartTicks, -1, 10000000, "0.00", "s"))
                End If
                testStartTicks = DateTime.Now.Ticks
            End If
            testStartTicks = DateTime.Now.Ticks

            'check for attribute error
            valuefldIndex = streamFeatureClass.FindField(gridcodeFieldName)
            ' FindField returns a negative index when the field does not exist, and the function
            ' stops before any feature is read.
            If valuefldIndex < 0 Then
                If Not messages Is Nothing Then
                    messages.AddMessage(gridcodeFieldName & " could not be found")
                End If
                exMessage = gridcodeFieldName & " could not be found"
                Return exMessage
            End If

            'loop features to get list of OIDs to delete...
            pFCursor = streamFeatureClass.Search(Nothing, False)
            pFeature = pFCursor.NextFeature
            cnt = 0
            Do While Not (pFeature Is Nothing)
                If Not (trackcancel Is Nothing) Then
                    If Not (trackcancel.Continue) Then
                        If Not (messages Is Nothing) Then messages.AddMessage("Operation cancelled by the user!")
                        exMessage = "Operation cancelled by the user!"
                        Return exMessage
                    End If
                End If
                ' A feature already marked for deletion or already kept as a survivor belongs to a
                ' group handled earlier and is skipped.
                If (Not DeleteOIDList.Contains(pFeature.OID) AndAlso Not CheckedOIDList.Contains(pFeature.OID)) Then
                    curValue = pFeature.Value(valuefldIndex)
                    ' The value is written unquoted, so the clause assumes a numeric grid code
                    ' field.
                    pQueryFilter.WhereClause = gridcodeFieldName & " = " & curValue
                    ' Values held by a single feature are left alone and never recorded in
                    ' CheckedOIDList.
                    pcurveCount = streamFeatureClass.FeatureCount(pQueryFilter)
                    If (pcurveCount > 1) Then

                        ' A non-recycling cursor is needed because pDupFeatureKeep must stay a
                        ' valid, separate feature object while the cursor advances.
                        pDupFCursor = streamFeatureClass.Search(pQueryFilter, False)
                        pDupFeature = pDupFCursor.NextFeature
                        pDupFeatureKeep = pDupFeature
                        pDupCurve = pDupFeature.ShapeCopy
                        pLen = pDupCurve.Length
                        pcurveCount = 0
                        Do While Not (pDupFeature Is Nothing)
                            ' The first feature seeds the survivor and its length. Example: OIDs
                            ' 10, 11 and 12 with lengths 5, 8 and 3. 11 is longer, so 10 is marked
                            ' and 11 becomes the survivor with length 8. 12 is shorter, so it is
                            ' marked. On equal lengths the later feature is marked, which keeps
                            ' the earliest one found.
                            If (pcurveCount <> 0) Then
                                pDupCurve = pDupFeature.ShapeCopy

                                If (pDupCurve.Length > pLen) Then
                                    pLen = pDupCurve.Length
                                    DeleteOIDList.Add(pDupFeatureKeep.OID)
                                    pDupFeatureKeep = pDupFeature
                                Else
                                    DeleteOIDList.Add(pDupFeature.OID)
                                End If
                            End If

                            pcurveCount = pcurveCount + 1
                            pDupFeature = pDupFCursor.NextFeature
                        Loop
                        ' Records the survivor so its later appearance in the outer scan is
                        ' skipped.
                        If (pcurveCount > 0) Then
                            CheckedOIDList.Add(pDupFeatureKeep.OID)
                        End If
                        ' Releases each group's cursor right away so COM cursors do not pile up
                        ' over the outer loop.
                        If Not pDupFCursor Is Nothing Then
                            System.Runtime.InteropServices.Marshal.ReleaseComObject(pDupFCursor)
                            pDupFCursor = Nothing
                        End If

                    End If
                End If
                pFeature = pFCursor.NextFeature
                cnt = cnt + 1
            Loop

            If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) Then messages.AddMessage("Collecting duplicates: " & DeleteOIDList.Count & " duplicate lines found. dt=" & ApConfigBasic.GetDSMsg(testStartTicks, -1, 10000000, "0.0", "s"))

            'remove those OIDs to delete...
            If (DeleteOIDList.Count > 0) Then
                testStartTicks = DateTime.Now.Ticks
                ' Deletions run inside an edit session opened by GPUtilities. Each delete is
                ' wrapped so a missing or failing feature does not stop the others.
                pGPUtils2.SetupEditSession(CType(streamFeatureClass, IClass))
                For Each pOID As Integer In DeleteOIDList
                    Try
                        pFeature = streamFeatureClass.GetFeature(pOID)
                        If Not pFeature Is Nothing Then pFeature.Delete()
                    Catch ex As Exception
                    End Try
                Next
                ' Closes the edit session with False. The Catch path calls it with True before
                ' returning.
                pGPUtils2.CleanupEditSession(False)
                If Not messages Is Nothing AndAlso (ApConfigBasic.ProgDebugLevel And 1) Then messages.AddMessage("Deleting " & DeleteOIDList.Count & " duplicate lines. dt=" & ApConfigBasic.GetDSMsg(testStartTicks, -1, 10000000, "0.0", "s"))
            End If

            If Not (messages Is Nothing) Then messages.AddMessage("Cleaning stream features completed. (Elapsed Time: " & ApConfigBasic.GetDSMsg(pStartTicks, -1, 10000000, "0.0", "s") & ")")

        Catch ex As Exception
            ' The error path closes any open edit session with True, then returns the exception
            ' text. The Finally block still runs afterwards.
            If Not pGPUtils2 Is Nothing Then pGPUtils2.CleanupEditSession(True)
            exMessage = ex.ToString
            Return exMessage
        Finally
            If Not pGPUtils2 Is Nothing Then pGPUtils2.CleanupEditSession(False)
            If Not pFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If Not pDupFCursor Is Nothing Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(pDupFCursor)
                pDupFCursor = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Produces up to six parameter rasters from the soil and land-use lookup attributes joined to
    ''' the SoilLUPoly layer, writing only those whose target location is set. Returns the success
    ''' text or the exception text.
    ''' </summary>
    Public Shared Function GreenAmptRasters(ByVal apLayers As ApLayers, ByVal debug As Integer, ByRef trackcancel As ITrackCancel, ByRef messages As IGPMessages, ByRef exMessage As String) As String

        Dim pCellSize As String = ""
        Dim Utils As New ApUtilsGen
        Try
            Dim pGPUtils2 As IGPUtilities2 = New GPUtilities

            Dim pGeoProcessor As New ESRI.ArcGIS.Geoprocessing.GeoProcessor

            ' how to get the cell size
            Dim pDemLayer As IRasterLayer = CType(apLayers.GetApLayerByTagName("DEM").pLayer, IRasterLayer)
            If Not pDemLayer Is Nothing Then
                pCellSize = RasterHelper.GetMeanCellSize(pDemLayer.Raster, exMessage)
            End If

            ' // conversion of the SoilLU Polygon to Sat, Srt, PressureHead grids
            Dim soilLULayer As ApLayer = apLayers.GetApLayerByTagName("SoilLUPoly")
            Dim pLayer As IFeatureLayer = soilLULayer.pLayer
            Dim pFClass As IFeatureClass = pLayer.FeatureClass

            'update fields index
            soilLULayer.Fields.UpdateFieldsIndex(pFClass)
            Dim pSoilCodeField As ApField = soilLULayer.Fields.GetApFieldByTagName("SOILCODE")
            Dim pLandUseCodeField As ApField = soilLULayer.Fields.GetApFieldByTagName("LANDUSECODE")

            Dim SoilTable As ApLayer = apLayers.GetApLayerByTagName("SoilLookup")
            Dim pSoilTable As ITable = SoilTable.pTable
            Dim pSoil_SoilCodeField2 As ApField = SoilTable.Fields.GetApFieldByTagName("SOILCODE")
            Dim pKSat As ApField
            Dim pSoilStorage As ApField

            Dim LandUseTable As ApLayer = apLayers.GetApLayerByTagName("LandUseLookup")
            Dim pLandUseTable As ITable = LandUseTable.pTable
            Dim pLandUse_LandUseCodeField2 As ApField = LandUseTable.Fields.GetApFieldByTagName("LANDUSECODE")

            ' // Add Join to the SoilLUPoly
            Dim pSoilLUFeatLayer As IGeoFeatureLayer = CType(pLayer, IGeoFeatureLayer)
            ' A join is added only if that table is not already joined, so repeated runs do not
            ' stack joins. The polygon SOILCODE and LANDUSECODE fields are matched to the lookup
            ' tables' code fields.
            If GDBHelper.JoinTableExist(pSoilLUFeatLayer, pSoilTable) = False Then
                GDBHelper.JoinTableToLayer(pSoilLUFeatLayer, pSoilTable, pSoilCodeField.Name, pSoil_SoilCodeField2.Name, exMessage)
            End If
            If GDBHelper.JoinTableExist(pSoilLUFeatLayer, pLandUseTable) = False Then
                GDBHelper.JoinTableToLayer(pSoilLUFeatLayer, pLandUseTable, pLandUseCodeField.Name, pLandUse_LandUseCodeField2.Name, exMessage)
            End If

            ' BrowseName qualifies joined fields as "table.field", which is how joined attributes
            ' are named on the layer. For a lookup table browsed as "SoilLookup", KSAT would be
            ' addressed as "SoilLookup.KSAT".
            Dim pSoilPptDataSet As IDataset = CType(pSoilTable, IDataset)
            Dim pLandUsePptDataSet As IDataset = CType(pLandUseTable, IDataset)

            Dim pStringArray As String()
            Dim pVarArray As IVariantArray

            Dim pfield As ApField

            Dim DCIAGrid As ApLayer = apLayers.GetApLayerByTagName("DCIAGrid")
            ' An empty TargetLocation skips the raster. FeatureToRaster gets the joined layer, the
            ' qualified field, the output path and the cell size, and the same four-argument
            ' pattern repeats for every raster below.
            If Not (DCIAGrid.TargetLocation = "") Then
                pfield = LandUseTable.Fields.GetApFieldByTagName("DCIA")
                pVarArray = New VarArray
                pVarArray.Add(pLayer)
                pVarArray.Add(pLandUsePptDataSet.BrowseName & "." & pfield.Name)
                pVarArray.Add(DCIAGrid.FullDataPathFC)
                pVarArray.Add(pCellSize)
                pGeoProcessor.Execute("FeatureToRaster_conversion", pVarArray, trackcancel)
            End If

            ' Percent impervious comes from the land-use table, like DCIA.
            Dim PctImpGrid As ApLayer = apLayers.GetApLayerByTagName("PctImpGrid")
            If Not (PctImpGrid.TargetLocation = "") Then
                pfield = LandUseTable.Fields.GetApFieldByTagName("PCTIMP")
                pVarArray = New VarArray
                pVarArray.Add(pLayer)
                pVarArray.Add(pLandUsePptDataSet.BrowseName & "." & pfield.Name)
                pVarArray.Add(PctImpGrid.FullDataPathFC)
                pVarArray.Add(pCellSize)
                pGeoProcessor.Execute("FeatureToRaster_conversion", pVarArray, trackcancel)
            End If

            ' The remaining four rasters (KSAT, SOILSTORAGE, SOILSUCTION, POROSITY) take their
            ' values from the soil lookup table.
            Dim KSatGrid As ApLayer = apLayers.GetApLayerByTagName("KSatGrid")
            If Not (KSatGrid.TargetLocation = "") Then
                pKSat = SoilTable.Fields.GetApFieldByTagName("KSAT")
                pVarArray = New VarArray
                pVarArray.Add(pLayer)
                pVarArray.Add(pSoilPptDataSet.BrowseName & "." & pKSat.Name)
                pVarArray.Add(KSatGrid.FullDataPathFC)
                pVarArray.Add(pCellSize)
                pGeoProcessor.Execute("FeatureToRaster_conversion", pVarArray, trackcancel)
            End If

            Dim SStgrid As ApLayer = apLayers.GetApLayerByTagName("SStGrid")
            If Not (SStgrid.TargetLocation = "") Then
                pSoilStorage = SoilTable.Fields.GetApFieldByTagName("SOILSTORAGE")
                pVarArray = New VarArray
                pVarArray.Add(pLayer)
                pVarArray.Add(pSoilPptDataSet.BrowseName & "." & pSoilStorage.Name)
                pVarArray.Add(SStgrid.FullDataPathFC)
                pVarArray.Add(pCellSize)
                pGeoProcessor.Execute("FeatureToRaster_conversion", pVarArray, trackcancel)
            End If

            ' Soil suction is the third of the four soil-table rasters and follows the same
            ' pattern as KSAT.
            Dim SSugrid As ApLayer = apLayers.GetApLayerByTagName("SSuGrid")
            If Not (SSugrid.TargetLocation = "") Then
                Dim pSoilSuction As ApField = SoilTable.Fields.GetApFieldByTagName("SOILSUCTION")
                pVarArray = New VarArray
                pVarArray.Add(pLayer)
                pVarArray.Add(pSoilPptDataSet.BrowseName & "." & pSoilSuction.Name)
                pVarArray.Add(SSugrid.FullDataPathFC)
                pVarArray.Add(pCellSize)
                pGeoProcessor.Execute("FeatureToRaster_conversion", pVarArray, trackcancel)
            End If

            ' Porosity is the last conversion and comes from the soil table like the other three.
            Dim Poro As ApLayer = apLayers.GetApLayerByTagName("PorosityGrid")
            If Not (Poro.TargetLocation = "") Then
                Dim pPorosity As ApField = SoilTable.Fields.GetApFieldByTagName("POROSITY")
                pVarArray = New VarArray
                pVarArray.Add(pLayer)
                pVarArray.Add(pSoilPptDataSet.BrowseName & "." & pPorosity.Name)
                pVarArray.Add(Poro.FullDataPathFC)
                pVarArray.Add(pCellSize)
                pGeoProcessor.Execute("FeatureToRaster_conversion", pVarArray, trackcancel)
            End If


            '**** Key Step!!! Do garbage collection to free 
            '***** up locks on intermediate layers
            System.Windows.Forms.Application.DoEvents()

            ' Waiting for pending finalizers makes the released COM wrappers finish before the
            ' joins are removed.
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()

            ' Joins are removed only on this success path. If a conversion throws, the Catch
            ' returns with the joins still on the layer.
            GDBHelper.RemoveAllJoinsLayer(pSoilLUFeatLayer, exMessage)

            Return "Green&Ampt parameters rasters computed successfully!"

        Catch ex As Exception
            ' The exception text is stored in exMessage and also returned as the result.
            exMessage = ex.ToString
            Return ex.ToString
        End Try
    End Function
#End Region

End Class
